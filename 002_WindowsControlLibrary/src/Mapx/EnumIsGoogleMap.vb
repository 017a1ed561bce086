Namespace Mapx
''' <summary>
''' Single member cGCJ02 = 0, and CorrectLngLat converts only for this value.
''' </summary>
Public Enum EnumIsGoogleMap
    cGCJ02 = 0
End Enum
End Namespace
