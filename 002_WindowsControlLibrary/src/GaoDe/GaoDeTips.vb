' Queries an HTTP input-tips API for place suggestions that match keywords, and deserializes the
' JSON reply into result and tip objects. ClassGaoDeTipsApi sends the request asynchronously. It
' delivers the parsed result, together with the adjusted response text, through the recGaoDeTips
' event, which is raised on the thread that completes the response. ClassGaoDeTipsResult holds the
' reply's status fields and its tip list. Each ClassGaoDeTip splits its location text into numeric
' longitude and latitude as that text is set.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization

Namespace GaoDe
<Serializable()>
Public Class ClassGaoDeTipsApi
    ''' <summary>
    ''' This key is sent as the key query parameter on every request this instance makes.
    ''' </summary>
    Private GaoDeKey As String = ""

    ' <summary>  
    ' t_构建完成后通知事件  
    ' </summary>  
    Public Event recGaoDeTips(ByVal o As Object, ByVal GaoDeTipsResult As ClassGaoDeTipsResult, ByVal recStr As String)
    ' <summary>  
    ' t_获取地址  
    ' </summary>  
    Public Sub New(ByVal key As String)
        Me.GaoDeKey = key
    End Sub
    Public Sub GetGaoDeTips(keyWords As String, city As String)
        Try
            ' The base address comes from the gaoDeUrl setting, and only the keywords are
            ' URL-encoded. A non-empty city replaces this request with one that adds a city
            ' parameter.
            Dim httpReq As HttpWebRequest = WebRequest.Create(String.Format("{2}/v3/assistant/inputtips?output=json&keywords={0}&key={1}", System.Web.HttpUtility.UrlEncode(keyWords), GaoDeKey, My.Settings.gaoDeUrl))
            If city.Length > 0 Then
                httpReq = WebRequest.Create(String.Format("{3}/v3/assistant/inputtips?output=json&keywords={0}&key={1}&city={2}", System.Web.HttpUtility.UrlEncode(keyWords), GaoDeKey, city, My.Settings.gaoDeUrl))
            End If

            With httpReq
                ' The request and the keywords travel as the async state array, which the private
                ' overload unpacks. This method returns at once, and the result arrives only
                ' through recGaoDeTips.
                .BeginGetResponse(AddressOf GetGaoDeTips, New Object() {httpReq, keyWords})
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetGaoDeTips")
        End Try
    End Sub

    ' <summary>  
    ' t_获取结果  
    ' </summary>  
    Private Sub GetGaoDeTips(ByVal ir As IAsyncResult)
        Try
            Dim httpReq As HttpWebRequest = CType(ir.AsyncState(0), HttpWebRequest)
            Dim keyWords As String = CType(ir.AsyncState(1), String)
            Dim result As ClassGaoDeTipsResult
            With httpReq
                Dim wstr As String

                ' The reader detects the text encoding from a byte order mark when one is present.
                Using sr As StreamReader = New StreamReader(.GetResponse().GetResponseStream, True)
                    wstr = sr.ReadToEnd()
                    ' Every empty JSON array but the tips list becomes an empty string literal before
                    ' parsing. The text passed with the event carries this replacement too.
                    wstr = wstr.Replace("[]", "''").Replace("""tips"":''", """tips"":[]")

                    ' Json.NET maps the reply's fields by name onto ClassGaoDeTipsResult
                    ' properties. The success flag is assigned afterwards by
                    ' ClassGetGaoDeTipsSync.
                    result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ClassGaoDeTipsResult)(wstr)
                    If result.status = EnumAddrResult.无 Then
                    End If
                    ' The async result is passed as the sender. If any step above throws, the
                    ' exception is only logged and no event is raised.
                    RaiseEvent recGaoDeTips(ir, result, wstr)
                End Using
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "GetGaoDeTips1")
        End Try
    End Sub
End Class
<Serializable()>
Public Class ClassGaoDeTipsResult
    Private successValue As Boolean
    Private infocodeValue As String
    Private statusValue As EnumAddrResult
    Private infoValue As String
    Private countValue As Integer
    ''' <summary>
    ''' The list starts empty, so tips is not Nothing when the reply omits the tips field.
    ''' </summary>
    Private tipsValue As List(Of ClassGaoDeTip) = New List(Of ClassGaoDeTip)

    ' <summary>  
    ' t_构建是否成功  
    ' </summary>  
    Public Property success() As Boolean

        Get
            Return Me.successValue
        End Get

        Set(ByVal value As Boolean)
            Me.successValue = value
        End Set

    End Property
    Public Property infocode() As String

        Get
            Return Me.infocodeValue
        End Get

        Set(ByVal value As String)
            Me.infocodeValue = value
        End Set

    End Property
    Public Property status() As EnumAddrResult

        Get
            Return Me.statusValue
        End Get

        Set(ByVal value As EnumAddrResult)
            Me.statusValue = value
        End Set

    End Property
    Public Property info() As String

        Get
            Return Me.infoValue
        End Get

        Set(ByVal value As String)
            Me.infoValue = value
        End Set

    End Property
    Public Property count() As Integer

        Get
            Return Me.countValue
        End Get

        Set(ByVal value As Integer)
            Me.countValue = value
        End Set

    End Property
    Public Property tips() As List(Of ClassGaoDeTip)

        Get
            Return Me.tipsValue
        End Get

        Set(ByVal value As List(Of ClassGaoDeTip))
            Me.tipsValue = value
        End Set

    End Property

End Class

<Serializable()>
Public Class ClassGaoDeTip
    Private idValue As String
    Private nameValue As String
    Private districtValue As String
    Private adcodeValue As String
    Private locationValue As String
    Private latValue As Double
    Private lngValue As Double

    Public Property id() As String

        Get
            Return Me.idValue
        End Get

        Set(ByVal value As String)
            Me.idValue = value
        End Set

    End Property
    Public Property name() As String

        Get
            Return Me.nameValue
        End Get

        Set(ByVal value As String)
            Me.nameValue = value

        End Set

    End Property
    Public Property district() As String

        Get
            Return Me.districtValue
        End Get

        Set(ByVal value As String)
            Me.districtValue = value

        End Set

    End Property
    Public Property adcode() As String

        Get
            Return Me.adcodeValue
        End Get

        Set(ByVal value As String)
            Me.adcodeValue = value

        End Set

    End Property
    Public Property location() As String
        Get
            Return Me.locationValue
        End Get
        Set(ByVal value As String)
            Me.locationValue = value
            ' Location text is read as "lng,lat", so "116.4,39.9" sets lng to 116.4 and lat to
            ' 39.9 through implicit string-to-Double conversion. Text without a comma, or with
            ' more than two parts, leaves lat and lng unchanged.
            If value.Length > 0 And value.Contains(",") Then
                Dim latlng As String() = value.Split(",")
                If latlng.Length = 2 Then
                    lng = latlng(0)
                    lat = latlng(1)
                End If

            End If

        End Set

    End Property
    <XmlElement("lat")>
    Public Property lat() As Double
        Get
            Return Me.latValue
        End Get
        Set(ByVal value As Double)
            Me.latValue = value

        End Set

    End Property
    Public Property lng() As Double
        Get
            Return Me.lngValue
        End Get
        Set(ByVal value As Double)
            Me.lngValue = value

        End Set

    End Property
    Public Overrides Function ToString() As String
        With Me
            ' Joins all fields with commas, and lat and lng are turned into text using the current
            ' culture's number format.
            Return .adcode & "," & .district & "," & .id & "," & .lat & "," & .lng & "," & .location & "," & .name
        End With
    End Function
End Class

End Namespace
