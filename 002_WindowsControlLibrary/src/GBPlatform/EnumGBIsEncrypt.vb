Namespace GBPlatform
''' <summary>
''' Encryption flag: 0 none, 1 RSA; BatchSendMsg passes 0.
''' </summary>
Public Enum EnumGBIsEncrypt As Byte
    无加密 = 0
    RSA加密 = 1
End Enum
End Namespace
