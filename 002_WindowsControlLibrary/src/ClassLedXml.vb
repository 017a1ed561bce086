Imports System.Xml

''' <summary>
''' Builds LED server messages: an XML document in GBK bytes framed by "$$" before it and
''' "&amp;&amp;" after it.
''' </summary>
Public Class ClassLedXml
    Public Function CreateCHANGEOFSTATE_INFO(ByVal tid As String, ByVal isOnLine As Boolean) As Byte()
        Return CreateMessage("CHANGEOFSTATE_INFO", "TId", tid, "STATE", If(isOnLine, "1", "0"))
    End Function

    Public Function CreateCHANGEOFSTATE_INFOEx(ByVal v As ClassVehicleInfo, ByVal isOnLine As Boolean) As Byte()
        Return CreateMessage("CHANGEOFSTATE_INFOEx", "TId", v.TId, "VehicleNO", v.VehicleNO, "STATE", If(isOnLine, "1", "0"))
    End Function

    Public Function CreateLedDownLoadDataToLedServer(ByVal tid As String, ByVal b As Byte()) As Byte()
        ' Payload travels as uppercase hex without dashes, so bytes 0A FF become "0AFF".
        Return CreateMessage("LedDownLoadData", "TId", tid, "DATA", BitConverter.ToString(b).Replace("-", ""))
    End Function

    ''' <summary>
    ''' fields alternate element name and text: ("TId","7","STATE","1") gives
    ''' &lt;name&gt;&lt;TId&gt;7&lt;/TId&gt;&lt;STATE&gt;1&lt;/STATE&gt;&lt;/name&gt;. The loop
    ''' stops at Length - 2, so an odd trailing name is dropped. InnerText escapes XML characters in
    ''' values. Failures are logged and give Nothing.
    ''' </summary>
    Private Function CreateMessage(ByVal name As String, ByVal ParamArray fields() As String) As Byte()
        Try
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.AppendChild(doc.CreateElement(name))
            For i As Integer = 0 To fields.Length - 2 Step 2
                root.AppendChild(doc.CreateElement(fields(i))).InnerText = fields(i + 1)
            Next
            Return Text.Encoding.GetEncoding("GBK").GetBytes("$$" & doc.OuterXml & "&&")
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassLedXml_" & name)
        End Try
        Return Nothing
    End Function
End Class
