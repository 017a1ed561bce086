' Carries one taxi-call user's record: identity and contact details, family, company and
' registration addresses with coordinates, the registration source, the review state and several
' directory strings. The constructor gives each string it sets an empty value, each date the
' current time and each enum a fixed default. ToString writes most fields into one line.
Option Strict On
Namespace Voice
Public Class ClassTaxiCallUserinfo


    ''' <summary>
    ''' Although this initializer creates a ClassTaxiCompanyInfo, the constructor later sets tag to
    ''' Nothing, so a new instance starts with no tag.
    ''' </summary>
    Public Property tag As New ClassTaxiCompanyInfo
    Public Property submitDate As Date
    Public Property reviewSuggestions As String
    Public Property reviewMan As String
    Public Property reviewDate As Date
    Public Property reviewStatus As EnumReviewStatus
    Public Property yuYueZhengDir As String
    Public Property heYingDir As String
    Public Property xingShiZhengDir As String
    Public Property jiaShiZhengDir As String
    Public Property zhiGeZheng As String
    Public Property cardID As String
    Public Property companyID As String

    Public Sub New()
        With Me
            .compAddr = ""
            .compLat = 0
            .compLng = 0
            .compLng = 0
            .createDate = Now
            .famiAddr = ""
            .famiLat = 0
            .famiLng = 0
            .memo = ""
            .openID = ""
            .phone = ""
            .regAddr = ""
            .regLat = 0
            .regLng = 0
            ' New users default to an unknown registration source, male sex, the ordinary user
            ' type and unreviewed status.
            .regSrc = EnumAccessDeviceType.未知
            .sex = EnumSex.男
            .userName = ""
            .vno = ""
            .userType = EnumTaxiUserType.普通用户
            .companyID = ""
            .cardID = ""
            .heYingDir = ""
            .jiaShiZhengDir = ""
            .xingShiZhengDir = ""
            .yuYueZhengDir = ""
            .zhiGeZheng = ""
            .reviewDate = Now
            .reviewMan = ""
            .reviewStatus = EnumReviewStatus.未审核
            .reviewSuggestions = ""
            .submitDate = Now
            .tag = Nothing
        End With
    End Sub

    Public Overrides Function ToString() As String
        With Me
            Dim str As String = "cardID:{0},compAddr:{1},companyID:{2},compLat:{3},compLng:{4},createDate:{5},famiAddr:{6},famiLat:{7},famiLng:{8},heYingDir:{9},jiaShiZhengDir:{10},memo:{11},openID:{12},phone:{13},regAddr:{14},regLat:{15},regLng:{16},regSrc:{17},reviewDate:{18},reviewMan:{19},reviewStatus:{20},reviewSuggestions:{21},sex:{22},submitDate:{23},userID:{24},userName:{25},userType:{26},vno:{27},xingShiZhengDir:{28},yuYueZhengDir:{29},zhiGeZheng:{30}"
            ' The 31 placeholders map in order to the arguments, and tag is not printed; a new
            ' field needs both a placeholder and an argument at the matching index.
            Return String.Format(str, .cardID, .compAddr, .companyID, .compLat, .compLng, .createDate, .famiAddr, .famiLat, .famiLng, .heYingDir, .jiaShiZhengDir, .memo, .openID, .phone, .regAddr, .regLat, .regLng, .regSrc, .reviewDate, .reviewMan, .reviewStatus, .reviewSuggestions, .sex, .submitDate, .userID, .userName, .userType, .vno, .xingShiZhengDir, .yuYueZhengDir, .zhiGeZheng)
        End With
    End Function

    Public Property vno As String
    Public Property userType As EnumTaxiUserType
    ''' <summary>
    ''' The constructor assigns Now again, replacing this initializer's value.
    ''' </summary>
    Public Property createDate As DateTime = Now
    Public Property phone As String
    Public Property openID As String
    Public Property userName As String
    Public Property sex As EnumSex
    Public Property famiAddr As String
    Public Property compAddr As String
    Public Property famiLng As Double
    Public Property famiLat As Double
    Public Property compLng As Double
    Public Property compLat As Double
    Public Property memo As String
    ''' <summary>
    ''' The constructor does not assign userID, so it stays 0 until it is set.
    ''' </summary>
    Public Property userID As Integer
    Public Property regLng As Double
    Public Property regLat As Double
    Public Property regAddr As String
    Public Property regSrc As EnumAccessDeviceType


End Class

End Namespace
