Imports System.Net
Imports System.Text
Imports VelroTo.Common

''' <summary>A server program from Debian's packages, run on loopback for one test.</summary>
Public Class Peer
    Implements IDisposable

    Private ReadOnly _process As Process
    Private ReadOnly _output As New StringBuilder()

    Public Sub New(ByVal file As String, ByVal arguments As String)
        Dim info As New ProcessStartInfo(file, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        _process = Process.Start(info)
        AddHandler _process.OutputDataReceived, AddressOf Received
        AddHandler _process.ErrorDataReceived, AddressOf Received
        _process.BeginOutputReadLine()
        _process.BeginErrorReadLine()
    End Sub

    Private Sub Received(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)
        SyncLock _output
            _output.AppendLine(e.Data)
        End SyncLock
    End Sub

    ''' <summary>What the program printed so far.</summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock _output
                Return _output.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>Waits up to five seconds for the text in the program's output.</summary>
    Public Function WaitForOutput(ByVal text As String) As Boolean
        For i As Integer = 1 To 50
            If Output.Contains(text) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ''' <summary>Waits until the program accepts TCP connections on the port.</summary>
    Public Function WaitForTcp(ByVal port As Integer) As Peer
        For i As Integer = 1 To 100
            Try
                Using probe As New Sockets.TcpClient("127.0.0.1", port)
                    Return Me
                End Using
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException(Output)
    End Function

    ''' <summary>Waits until the program has bound the UDP port (read from /proc/net/udp).</summary>
    Public Function WaitForUdp(ByVal port As Integer) As Peer
        Dim local As String = ":" & port.ToString("X4") & " "
        For i As Integer = 1 To 100
            If IO.File.ReadAllLines("/proc/net/udp").Any(Function(l) l.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(1).EndsWith(local.Trim())) Then Return Me
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException(Output)
    End Function

    ''' <summary>Waits up to 30 seconds for the program to end and returns its exit code.</summary>
    Public Function ExitCode() As Integer
        If Not _process.WaitForExit(30000) Then Throw New TimeoutException(Output)
        Return _process.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit(5000)
    End Sub
End Class

Module TestLog
    Private _started As Boolean

    ''' <summary>Starts the application log once, as the program does before anything else.</summary>
    Sub EnsureLog()
        SyncLock GetType(TestLog)
            If Not _started Then
                Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "VelroToNetTests")
                IO.Directory.CreateDirectory(folder)
                Log.CreateInstance(folder, "Tests ", 1)
                _started = True
            End If
        End SyncLock
    End Sub

    ''' <summary>Waits for the event to be set, failing the test after five seconds.</summary>
    Sub Await(ByVal signal As Threading.WaitHandle, ByVal what As String)
        If Not signal.WaitOne(5000) Then Throw New TimeoutException(what)
    End Sub
End Module
