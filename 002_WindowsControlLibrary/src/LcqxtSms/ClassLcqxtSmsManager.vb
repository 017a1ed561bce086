Imports System.Net
Imports System.Xml

Namespace LcqxtSms
    ''' <summary>
    ''' Sends one SMS through ModuleSmsPost.PostSms to the URL in the lcqxtSmsUrl setting and turns
    ''' the XML reply into a ClassLcqxtReturnsms. Any failure is logged and yields Nothing, whether
    ''' it comes from the network post, the XML load or elsewhere, so callers must check for Nothing
    ''' before reading fields.
    ''' </summary>
    Public Class ClassLcqxtSmsManager
        Public Function SendSms(ByVal custId As String, ByVal userName As String, ByVal pwd As String, ByVal phone As String, ByVal content As String, ByVal state As Object) As ClassLcqxtReturnsms
            Try
                Dim reply As String = ModuleSmsPost.PostSms(My.Settings.lcqxtSmsUrl, custId, userName, pwd, phone, content)
                Dim doc As New XmlDocument
                doc.LoadXml(reply)
                Dim result As New ClassLcqxtReturnsms
                With result
                    ' The // path finds the element at any depth, and a missing element gives
                    ' Nothing, which replaces the "" default.
                    .returnstatus = doc.SelectSingleNode("//returnstatus")?.InnerText
                    .message = doc.SelectSingleNode("//message")?.InnerText
                    .remainpoint = doc.SelectSingleNode("//remainpoint")?.InnerText
                    .taskID = doc.SelectSingleNode("//taskID")?.InnerText
                    .successCounts = doc.SelectSingleNode("//successCounts")?.InnerText
                End With
                Return result
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassLcqxtSmsManager_SendSms")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
