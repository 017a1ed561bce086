Namespace GBPlatform
    ''' <summary>
    ''' Turns a phone book update into bytes: SetType, a contact count byte, then for each contact
    ''' its Flag and the phone number and name, each with a one-byte length prefix. Any count or
    ''' encoded length over 255 makes CByte throw. The exception is logged and Nothing is returned.
    ''' </summary>
    Public Class ClassTelePhoneBookSet
        Public Class ClassContact
            Public Property Flag As Byte
            Public Property PhoneNum As String = ""
            Public Property Name As String = ""
        End Class

        Public Property SetType As Byte
        Public Property Contacts As New List(Of ClassContact)

        Public Function ToBytes() As Byte()
            Try
                Dim b As New List(Of Byte)
                b.Add(SetType)
                b.Add(CByte(Contacts.Count))
                For Each c As ClassContact In Contacts
                    b.Add(c.Flag)
                    Dim num() As Byte = ConvertStringToArray(c.PhoneNum)
                    ' The length prefix is the encoded byte length, not the character count.
                    b.Add(CByte(num.Length))
                    b.AddRange(num)
                    Dim name() As Byte = ConvertStringToArray(c.Name)
                    b.Add(CByte(name.Length))
                    b.AddRange(name)
                Next
                Return b.ToArray
            Catch ex As Exception
                My.Application.Log.WriteException(ex, TraceEventType.Critical, "ClassTelePhoneBookSet_ToBytes")
            End Try
            Return Nothing
        End Function
    End Class
End Namespace
