' Reads and writes string values in an INI file named after the program and kept in the
' application directory, through the kernel32 private-profile functions. The constructor stores
' the program name, which serves both as the file name and as the single INI section, so each
' method's Section argument is really the key within that section. ReadINI and WriteINI use the
' ANSI entry points and ReadINIW and WriteINIW the Unicode ones. InitIniFile seeds a missing file
' with one empty key per enum name. Failures are logged and become an empty string or a zero
' return.
Imports System.Runtime.InteropServices
Imports System.Text
Public Class ClassIniOpr
    Private ProgramName As String
    Public Sub New(ByVal pName)
        ProgramName = String.Empty
        ProgramName = CStr(pName)
    End Sub

    ''' <summary>
    ''' Runs only when the file is missing, so an existing file keeps its values; each enum member
    ''' name becomes a key with an empty value through WriteINI.
    ''' </summary>
    Public Sub InitIniFile(ByVal enumType As Type)
        Try
            With My.Computer.FileSystem
                Dim exprName As String = My.Application.Info.DirectoryPath & "\" & Me.ProgramName & ".ini"
                If Not .FileExists(exprName) Then
                    For Each value As String In System.Enum.GetNames(enumType)
                        WriteINI(value, "")
                    Next
                End If
            End With
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "CheckIniFile")
        End Try
    End Sub
    ''' <summary>
    ''' When cfullName is given it replaces the default path, but the section still comes from
    ''' ProgramName.
    ''' </summary>
    Public Overloads Function ReadINI(ByVal Section As String, Optional ByVal cfullName As String = Nothing) As String
        Try
            Dim strApplicationName As String = Me.ProgramName
            Dim strIniName As String = Me.ProgramName & ".ini"
            Dim strFileName As String = My.Application.Info.DirectoryPath & "\" & strIniName
            If cfullName IsNot Nothing Then
                strFileName = cfullName
            End If
            Dim encoding As Encoding = System.Text.Encoding.Default
            ' tmp(2048) holds 2049 characters, all Chr(0); the string built from it is the buffer
            ' the API fills, and Len gives its size.
            Dim tmp(2048) As Char
            Dim str As String = New String(tmp)
            Dim lpDefault As String = String.Empty
            GetPrivateProfileString(strApplicationName, Section, lpDefault, str, Len(str), strFileName)
            Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
            str = New String(encoding.GetChars(bytes))
            ' The API writes the value followed by a nul, so everything before the first Chr(0) is
            ' the value; a missing key yields lpDefault, which is the empty string.
            ReadINI = Left(str, InStr(str, Chr(0)) - 1)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadINI:" & Section)
            ReadINI = String.Empty
        End Try
    End Function
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                    ByVal lpKeyName As String, _
                                                    ByVal lpDefault As String, _
                                                    ByVal lpReturnedString As String, _
                                                    ByVal nSize As Int32, _
                                                    ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Returns the API result, which is nonzero on success; when an exception is caught, the
    ''' function returns its default of 0.
    ''' </summary>
    Public Overloads Function WriteINI(ByVal Section As String, ByVal valueDefault As String) As Long
        Try
            Dim strApplicationName As String = Me.ProgramName
            Dim strIniName As String = Me.ProgramName & ".ini"
            Dim strFileName As String = My.Application.Info.DirectoryPath & "\" & strIniName
            With My.Computer.FileSystem
                If Not .FileExists(strFileName) Then
                    ' Creates an empty file first when none exists at the default path.
                    .WriteAllText(strFileName, "", True)
                End If
            End With
            WriteINI = WritePrivateProfileString(strApplicationName, Section, valueDefault, strFileName)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "WriteINI:" & Section & " " & valueDefault)
        End Try
    End Function

    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
                                                      ByVal lpKeyName As String, _
                                                      ByVal lpString As String, _
                                                      ByVal lpFileName As String) As Int32


    ''' <summary>
    ''' Works like ReadINI but goes through the Unicode entry point and always reads the default
    ''' path, with no full-path override.
    ''' </summary>
    Public Function ReadINIW(ByVal Section As String) As String
        Try
            Dim strApplicationName As String = Me.ProgramName
            Dim strIniName As String = Me.ProgramName & ".ini"
            Dim encoding As Encoding = System.Text.Encoding.Default
            Dim tmp(2048) As Char
            Dim str As String = New String(tmp)
            Dim lpDefault As String = ""
            GetPrivateProfileStringW(strApplicationName, Section, lpDefault, str, Len(str), My.Application.Info.DirectoryPath & "\" & strIniName)
            Dim bytes As Byte() = System.Text.Encoding.Default.GetBytes(str.ToCharArray)
            str = New String(encoding.GetChars(bytes))
            ReadINIW = Left(str, InStr(str, Chr(0)) - 1)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "ReadINIW:" & Section)
            ReadINIW = String.Empty
        End Try
    End Function
    Private Declare Unicode Function GetPrivateProfileStringW Lib "kernel32" (ByVal lpApplicationName As String, _
                                                     ByVal lpKeyName As String, _
                                                     ByVal lpDefault As String, _
                                                     ByVal lpReturnedString As String, _
                                                     ByVal nSize As Int32, _
                                                     ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Unlike WriteINI, does not create the file beforehand; returns 0 after an exception is
    ''' logged.
    ''' </summary>
    Public Function WriteINIW(ByVal Section As String, ByVal lpDefault As String) As Long
        Try
            Dim strApplicationName As String = Me.ProgramName
            Dim strIniName As String = Me.ProgramName & ".ini"
            WriteINIW = WritePrivateProfileStringW(strApplicationName, Section, lpDefault, My.Application.Info.DirectoryPath & "\" & strIniName)
        Catch ex As Exception
            My.Application.Log.WriteException(ex, TraceEventType.Critical, "WriteINIW:" & Section & "  " & lpDefault)
        End Try
    End Function
    Private Declare Unicode Function WritePrivateProfileStringW Lib "kernel32" (ByVal lpApplicationName As String, _
                                                       ByVal lpKeyName As String, _
                                                       ByVal lpString As String, _
                                                       ByVal lpFileName As String) As Int32

End Class
