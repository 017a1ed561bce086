' Holds the parameters of an audio/video FTP upload request and packs them into one
' variable-length byte buffer. ToBytes first writes the server address, port, user name, password
' and directory, with each string preceded by its one-byte length. It then writes the logical
' channel, the start and end time, a 64-bit alert word and four one-byte options. Shared Convert
' helpers handle string encoding and the packing of the port, dates and integers.
Imports WindowsControlLibrary.GBPlatform

Namespace GBPlatform
Public Class ClassGBAVFtpUpload
    ''' <summary>
    ''' Stored as a raw byte, with SetExecuteCondition as the enum-typed way to set it. It is
    ''' written as the last byte of the buffer.
    ''' </summary>
    Public Property executeCondition() As Byte

    Public Property storePosition As EnumGBVideoResourceMemoryType

    Public Property codeStreamType As EnumGBVideoResourceCodeStreamType

    Public Property avResourceType As EnumGBVideoResourceType

    Public Property videoAlertFlag As New ClassGBVideoAlert
    Public Property positionAlertFlag As New ClassGBPositionAlert

    ''' <summary>
    ''' Both times default to the moment the object is created.
    ''' </summary>
    Public Property endTime As Date = Now()

    Public Property startTime As Date = Now()

    Public Property logicalChannel As EnumGBAVLogicalChannelID

    Public Property ftpDir As String = ""

    Public Property pass As String = ""

    Public Property userName As String = ""

    Public Property port As Integer

    Public Property ip As String = ""

    Public Sub SetExecuteCondition(ByVal b As EnumGBAVExecuteCondition)
        Me.executeCondition = b
    End Sub

    Public Function ToBytes() As Byte()
        Dim tipbyte = ConvertStringToArray(Me.ip)
        Dim usernamebyte = ConvertStringToArray(Me.userName)
        Dim passbyte = ConvertStringToArray(Me.pass)
        Dim dirbyte = ConvertStringToArray(Me.ftpDir)
        ' The fixed fields take 31 bytes. Each encoded string adds its own length.
        Dim tb(31 + tipbyte.Length + usernamebyte.Length + passbyte.Length + dirbyte.Length - 1) As Byte
        Dim j As Integer = 0
        ' The length is an Integer narrowed to Byte, so each encoded string must be at most 255
        ' bytes long.
        tb(j) = tipbyte.Length
        j += 1

        Array.Copy(tipbyte, 0, tb, j, tipbyte.Length)
        j += tipbyte.Length

        Dim t = ConvertShortToArray(Me.port)
        Array.Copy(t, 0, tb, j, t.Length)
        j += t.Length

        tb(j) = usernamebyte.Length
        j += 1

        Array.Copy(usernamebyte, 0, tb, j, usernamebyte.Length)
        j += usernamebyte.Length
        tb(j) = passbyte.Length
        j += 1

        Array.Copy(passbyte, 0, tb, j, passbyte.Length)
        j += passbyte.Length
        tb(j) = dirbyte.Length
        j += 1

        Array.Copy(dirbyte, 0, tb, j, dirbyte.Length)
        j += dirbyte.Length
        tb(j) = Me.logicalChannel
        j += 1

        t = ConvertDateToBcd(Me.startTime)
        Array.Copy(t, 0, tb, j, t.Length)
        j += t.Length

        t = ConvertDateToBcd(Me.endTime)
        Array.Copy(t, 0, tb, j, t.Length)
        j += t.Length
        ' Video alert bits fill the upper 32 bits and position alert bits the lower 32. A video
        ' value of 1 and a position value of 2 give &H0000000100000002.
        Dim alert As ULong = Me.videoAlertFlag.ToInt32()
        alert = alert << 32
        alert = alert + Me.positionAlertFlag.ToInt()
        t = ConvertLongToArray(alert)
        Array.Copy(t, 0, tb, j, t.Length)
        j += t.Length
        tb(j) = Me.avResourceType
        j += 1
        tb(j) = Me.codeStreamType
        j += 1
        tb(j) = Me.storePosition
        j += 1
        ' j is not advanced here because this is the final byte of the buffer.
        tb(j) = Me.executeCondition

        Return tb
    End Function
End Class

End Namespace
