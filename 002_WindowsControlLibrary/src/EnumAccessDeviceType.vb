''' <summary>
''' Byte codes numbered from 0 by order, so inserting a member shifts later values.
''' </summary>
Public Enum EnumAccessDeviceType As Byte
    未知 = 0
    电召服务
    转接器自动发送_语音
    电话拼车
    Web
    微信叫车
    预约叫车
    转接器自动发送_文本_预约叫车
    卫星定位移动站
    智能手机
    微信
    网约车安卓乘客端
    网约车苹果乘客端
    网约车安卓司机端
    网约车苹果司机端
    所有
End Enum
