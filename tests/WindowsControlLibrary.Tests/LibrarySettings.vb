''' <summary>Sets a value of the library's own My.Settings (a Friend class) for the tests' run.</summary>
Public Module LibrarySettings
    Public Sub SetLibrarySetting(ByVal name As String, ByVal value As Object)
        Dim t As Type = GetType(WindowsControlLibrary.InterfaceSqlCommon(Of Object)).Assembly.GetType("WindowsControlLibrary.My.MySettings")
        Dim settings As Configuration.ApplicationSettingsBase = t.GetProperty("Default").GetValue(Nothing)
        settings(name) = value
    End Sub
End Module
