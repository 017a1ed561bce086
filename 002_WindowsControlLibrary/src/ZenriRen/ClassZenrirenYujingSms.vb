Namespace ZenriRen
    ''' <summary>
    ''' A ZenrirenYujingSms row; Insert writes every field except id, and createDate defaults to the
    ''' moment the object is constructed.
    ''' </summary>
    Public Class ClassZenrirenYujingSms
        Public Property id As Integer
        Public Property createDate As DateTime = Now
        Public Property Doc_Number As String = ""
        Public Property yuJingSite As String = ""
        Public Property yuJingContent As String = ""
        Public Property rcvPhone As String = ""
        Public Property userName As String = ""
        Public Property userRole As Integer
    End Class
End Namespace
