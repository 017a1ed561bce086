' Holds settings for one transit target; the constructor sets the three strings to empty instead
' of Nothing, and tidListArr is skipped by data-contract serialization.
Imports System.Runtime.Serialization

Public Class ClassDataTransit
    Public Sub New()
        userName = ""
        ip = ""
        tidList = ""

    End Sub
  
    Public Property isEnable As Boolean
    Public Property tidList As String
    <IgnoreDataMember()> _
    Public Property tidListArr As New List(Of String)
    Public Property port As Integer
    Public Property ip As String
    Public Property userName As String
    Public Property sn As Integer
End Class
