Namespace ZenriRen
''' <summary>
''' A ZenriRenTransitReceiveParty row, looked up by UNLOAD_DESC.
''' </summary>
Public Class ClassZenriRenTransitReceiveParty
    Public Property unload_id As Integer
    Public Property UNLOAD_DESC As String = ""
End Class
End Namespace
