''' <summary>
''' Serializable record for one user: centre numbers, a name and password, a level, and a long set
''' of Boolean permission flags. The flags start False and the strings start empty rather than
''' Nothing. ClassUserInfoManager fills only CenterSN, BelongsTo and UserName, so every other
''' property of the users it returns keeps its default. Because the class does not override Equals,
''' list lookups on instances compare references.
''' </summary>
<Serializable()>
Public Class ClassUserInfo
    ''' <summary>
    ''' CenterSN identifies this row. BelongsTo holds the CenterSN of its parent, and
    ''' ClassUserInfoManager walks the hierarchy through that link.
    ''' </summary>
    Public Property CenterSN As Integer
    Public Property BelongsTo As Integer
    ''' <summary>
    ''' Empty defaults keep string calls on an unset user from meeting Nothing.
    ''' </summary>
    Public Property UserName As String = ""
    Public Property UserPwd As String = ""
    Public Property LocalLevel As Integer
    Public Property AddUser As Boolean
    Public Property AddVehicle As Boolean
    Public Property AllowCut As Boolean
    Public Property AllowListen As Boolean
    Public Property ArrVehicle As Boolean
    Public Property DeleteUser As Boolean
    Public Property DelVehicle As Boolean
    Public Property ModifyEndServerDate As Boolean
    Public Property ModifyEndVehicleServerDate As Boolean
    Public Property ModifyId As Boolean
    Public Property ModifyIP As Boolean
    Public Property ModifyUser As Boolean
    Public Property ModifyVehicle As Boolean
    Public Property SetOilOM As Boolean
    Public Property SetInterval As Boolean
    Public Property SetDistanceTip As Boolean
    Public Property BatchGpsLiXian As Boolean
    Public Property BatchAlert As Boolean
    Public Property ManualTakePhoto As Boolean
    Public Property AutoTakePhoto As Boolean
    Public Property MultiReport As Boolean
    Public Property OilReport As Boolean
    Public Property ExtendReport As Boolean
    Public Property NormalReport As Boolean
    Public Property TerminalDistanceReport As Boolean
    Public Property FiveDataManage As Boolean
    Public Property ContractReportManage As Boolean
    Public Property VehicleInfoManage As Boolean
    Public Property ptLineRegionSet As Boolean
    Public Property SealAlert As Boolean
    Public Property DisableCarUse As Boolean
    Public Property dailyReport As Boolean
    Public Property QiYun As Boolean
    Public Property imeiSendMsgQuery As Boolean
    Public Property transmitStoreManage As Boolean
    Public Property driverManage As Boolean
    Public Property codeTableManage As Boolean
    Public Property weatherManage As Boolean
    Public Property sendWeatherSms As Boolean
    Public Property taxiFeeSet As Boolean
    Public Property tradeReviewRight As Boolean
    Public Property regReviewRight As Boolean
End Class
