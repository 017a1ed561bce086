Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A stand-in from stubs/ started under Mono on a free loopback port, stopped on Dispose.
''' </summary>
Public Class StandInProcess
    Implements IDisposable

    ''' <summary>
    ''' Found once per AppDomain by walking up from the test binaries to the folder that holds
    ''' ResendFiveDataToLis.sln; exe paths and the working directory are taken relative to it.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' Each instance picks its own loopback port, passed as the first argument on the command line.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly process As Process

    ''' <param name="exe">the stand-in's path from the repository root</param>
    ''' <param name="args">what follows the port on its command line</param>
    Public Sub New(ByVal exe As String, ByVal args As String)
        ' The command line is the quoted exe path, then the port, then args, run under mono from
        ' the repository root.
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Root, exe) & """ " & Port & " " & args) With {
            .WorkingDirectory = Root, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        process = Process.Start(psi)
        ' Output and error are read asynchronously with no handler, so the child never blocks on a
        ' full pipe and its lines are discarded.
        process.BeginOutputReadLine()
        process.BeginErrorReadLine()
        ' Ready means a TCP connect to the port succeeds; tries repeat every 100 ms for up to 30
        ' s, after which the process is killed and a TimeoutException is raised.
        Dim limit As Date = Now.AddSeconds(30)
        While Now < limit
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                    Return
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        End While
        Dispose()
        Throw New TimeoutException(exe & " did not start")
    End Sub

    ''' <summary>The SQL Server stand-in on the library's schema and the given data files.</summary>
    Public Shared Function SqlServer(Optional ByVal dataFiles As String = "") As StandInProcess
        ' The schema folder comes first, then the data files; with the default empty string only
        ' the schema folder is given.
        Return New StandInProcess("stubs/SqlServerStub/bin/Debug/net48/SqlServerStub.exe", "002_WindowsControlLibrary/sql " & dataFiles)
    End Function

    Public ReadOnly Property ConnectionString As String
        Get
            ' The TCP:host,port form points the client at this instance's loopback port.
            Return "server=TCP:127.0.0.1," & Port & ";Initial Catalog=serverDataNew;Persist Security Info=True;User ID=sa;pwd=sa"
        End Get
    End Property

    Private Shared Function FindRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "ResendFiveDataToLis.sln"))
            ' TrimEnd drops the trailing separator of BaseDirectory so that GetDirectoryName goes
            ' up one level instead of only removing the separator.
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the OS choose a free port, which is read back from the endpoint
        ' before the listener stops.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Errors from Kill, for example when the process has already exited, are ignored.
        Try
            process.Kill()
        Catch ex As Exception
        End Try
    End Sub
End Class
