''' <summary>
''' Declares an empty class, so its instances carry no state or behavior.
''' </summary>
Public Class ClassTempGroupManager
End Class
