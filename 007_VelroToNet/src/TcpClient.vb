' Wraps a framework TCP socket in an event-driven connection, and adds a listener that hands out
' accepted sockets through an event. Once a connection exists, a chain of asynchronous reads runs
' on callback threads. Each completed read raises DataReceived with a copy of the bytes and starts
' the next read, until the peer closes or an error raises Disconnected. Sends go out either
' blocking or asynchronously, and the asynchronous path raises DataSent with the caller's state.
' Close clears the connection and stream fields, which is how a still-pending read learns to stop.
' TcpListener accepts on its own thread and raises NewClient for each socket, which the wrapping
' constructor can take over.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel
Imports VelroTo.Common

''' <summary>
''' The constructors that call LicenseManager.Validate check against the provider named here and
''' throw if validation fails.
''' </summary>
<LicenseProvider(GetType(BBLicenseProvider))>
Public Class TcpClient
    Implements IDisposable

    Friend Shared _log As New SwitchLog("TcpClient", "TcpClient", TraceLevel.Info, Log.Instance)
    Private _disposed As Boolean = False
    Private _Connection As System.Net.Sockets.TcpClient
    Private _ClStream As NetworkStream
    Public Event Disconnected As EventHandler
    Public Event DataReceived As EventHandler(Of DataReceivedEventArgs)
    Public Event DataSent As EventHandler(Of DataSentEventArgs)
    Private _Tag As String = String.Empty
    Private _LastResponse As DateTime = Now()
    ''' <summary>
    ''' Size of every receive buffer: the first one below and each fresh one that ClientReceiveData
    ''' allocates before its next read.
    ''' </summary>
    Private _BufferSize As Integer = 40960
    Private _Buffer(_BufferSize - 1) As Byte

    <Obsolete("Only for use by license provider")>
    Sub New()
        LicenseManager.Validate(GetType(TcpClient))
    End Sub
    ''' <summary>
    ''' Takes over an already connected socket, such as one from TcpListener.NewClient. The read
    ''' chain starts here, so DataReceived and Disconnected can be raised on a callback thread as
    ''' soon as this constructor runs.
    ''' </summary>
    Sub New(ByVal tcp As System.Net.Sockets.TcpClient, Optional ByVal tag As String = "")
        LicenseManager.Validate(GetType(TcpClient))
        _Connection = tcp
        _ClStream = _Connection.GetStream
        If String.IsNullOrEmpty(tag) Then
            _Tag = tcp.Client.RemoteEndPoint.ToString
        Else
            _Tag = tag
        End If
        _ClStream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ClientReceiveData, Nothing)
    End Sub

    ''' <summary>
    ''' Connects synchronously, so the constructor blocks until connected and throws if the
    ''' connection fails. With no tag, the endpoint text becomes the tag.
    ''' </summary>
    Public Sub New(ByVal remoteEp As IPEndPoint, Optional ByVal tag As String = "")
        _Connection = New System.Net.Sockets.TcpClient
        _Connection.Connect(remoteEp)
        _ClStream = _Connection.GetStream
        If String.IsNullOrEmpty(tag) Then
            _Tag = remoteEp.ToString
        Else
            _Tag = tag
        End If
        _ClStream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ClientReceiveData, Nothing)
    End Sub

    ''' <summary>
    ''' Creates an unconnected instance. Connect must run before any send or RemoteEndPoint use,
    ''' because those go through fields that are still Nothing.
    ''' </summary>
    Public Sub New(Optional ByVal tag As String = "")
        If Not String.IsNullOrEmpty(tag) Then _Tag = tag
    End Sub

    ''' <summary>
    ''' Unlike the constructors, this keeps a tag given earlier; the endpoint text only fills an
    ''' empty one.
    ''' </summary>
    Public Sub Connect(ByVal remoteEp As IPEndPoint)
        _Connection = New System.Net.Sockets.TcpClient
        _Connection.Connect(remoteEp)
        _ClStream = _Connection.GetStream
        If String.IsNullOrEmpty(_Tag) Then
            _Tag = remoteEp.ToString
        End If
        _ClStream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ClientReceiveData, Nothing)
    End Sub

    Public Sub New(ByVal remoteEp As IPEndPoint, ByVal setNoDelay As Boolean, Optional ByVal tag As String = "")
        _Connection = New System.Net.Sockets.TcpClient
        _Connection.Connect(remoteEp)
        ' Applied before any data is written; True turns off Nagle batching of small writes.
        _Connection.NoDelay = setNoDelay
        _ClStream = _Connection.GetStream
        If String.IsNullOrEmpty(tag) Then
            _Tag = remoteEp.ToString
        Else
            _Tag = tag
        End If
        _ClStream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ClientReceiveData, Nothing)
    End Sub

    Public Overrides Function ToString() As String
        ' Prefix of every log line in this class: the base type name, a dash and the tag.
        Return String.Format("{0} - {1}", MyBase.ToString, _Tag)
    End Function

    Public ReadOnly Property Tag() As String
        Get
            Return _Tag
        End Get
    End Property

    Public ReadOnly Property ReceiveBufferSize As Integer
        Get
            Return _BufferSize
        End Get
    End Property

    ''' <summary>
    ''' Blocks until the whole array is written, and throws if the stream is closed or Nothing.
    ''' </summary>
    Public Sub SendPacket(ByVal dgram() As Byte)
        _ClStream.Write(dgram, 0, dgram.Length)
    End Sub

    Public Sub SendPacketAsync(ByVal dgram() As Byte, ByVal state As Object)
        ' Returns at once. state comes back unchanged in DataSent's arguments, so callers can
        ' match completions to sends.
        _ClStream.BeginWrite(dgram, 0, dgram.Length, AddressOf SendPacketComplete, state)
    End Sub

    ''' <summary>
    ''' Runs on a callback thread. A failed write is only logged, and DataSent is not raised for it.
    ''' </summary>
    Private Sub SendPacketComplete(ByVal ar As IAsyncResult)
        Try
            _ClStream.EndWrite(ar)
            _log.WriteVerbose(ToString() & " - SendPacketComplete")
            RaiseEvent DataSent(Me, New DataSentEventArgs(ar.AsyncState))
        Catch ex As Exception
            Log.General.WriteError("{0} - SendPacketComplete failed - {1}", ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each call completes one read and, on success, starts the next, so at most one read is
    ''' outstanding and only that read writes into _Buffer.
    ''' </summary>
    Private Sub ClientReceiveData(ByVal ar As IAsyncResult)

        'Only receive data while the client is open
        Try
            ' After Close sets _Connection to Nothing, a pending read ends here without
            ' raising Disconnected. A read that failed on a dropped link goes on to EndRead,
            ' which reports the disconnect.
            If _Connection Is Nothing Then
                _log.WriteWarning(ToString() & " - not connected - aborting received data")
                Return
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.ToString)
            Return
        End Try

        Dim lngBytesReceived As Integer
        Try
            lngBytesReceived = _ClStream.EndRead(ar)
            ' Zero bytes means the peer closed its side, so Disconnected is raised and no further
            ' read is started.
            If lngBytesReceived > 0 Then
                _LastResponse = Now()
                ' Copies only the bytes received: for 100 bytes into the 40960-byte buffer,
                ' handlers get a 100-element array.
                Dim strReceived(lngBytesReceived - 1) As Byte
                Array.Copy(_Buffer, 0, strReceived, 0, lngBytesReceived)
                RaiseEvent DataReceived(Me, New DataReceivedEventArgs(strReceived))
                _Buffer = New Byte(_BufferSize - 1) {}
                _ClStream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ClientReceiveData, Nothing)
            Else
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            End If

        Catch ex As ThreadAbortException
            '---client connection forced closed---
        Catch ex As IOException
            '---client connection forced closed---
            Try
                ' A dropped link usually surfaces here. The chain ends after Disconnected because
                ' no new read is begun.
                _log.WriteError("{0} - Disconnected due to IOException '{1}'", ToString, ex.Message)
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            Catch ex2 As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        Catch ex As Exception
            Try
                _log.WriteError("{0} - Disconnected due to Exception '{1}'", ToString, ex.Message)
                RaiseEvent Disconnected(Me, EventArgs.Empty)
            Catch ex2 As Exception
                Trace.WriteLine(ex.ToString)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Closes the stream and then the socket, ignoring already-disposed errors, and clears both
    ''' fields. A second call does nothing because of the Nothing check, and Close itself never
    ''' raises Disconnected.
    ''' </summary>
    Public Sub Close()
        If Not _Connection Is Nothing Then
            Try : _ClStream?.Close()
            Catch ex As ObjectDisposedException : End Try
            Try : _Connection.Close()
            Catch ex As ObjectDisposedException : End Try
            _Connection = Nothing
            _ClStream = Nothing
        End If
    End Sub

    Public ReadOnly Property RemoteEndPoint As IPEndPoint
        Get
            ' Throws when not connected, since _Connection is Nothing before Connect and after
            ' Close.
            Return CType(_Connection.Client.RemoteEndPoint, IPEndPoint)
        End Get
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' _disposed is set even when disposing is False, so a later Dispose(True) skips Close.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                Close()
            End If
        End If
        _disposed = True
    End Sub

    ' Visual Basic .NET implementation of Dispose pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

Public Class TcpListener

    Public Event NewClient As EventHandler(Of NewTcpClientEventArgs)

    Private _Listener As System.Net.Sockets.TcpListener
    Private _thread As Thread

    ''' <summary>
    ''' Binds to every local IPv4 address on the port and accepts on a new foreground thread. Start
    ''' throws if the port cannot be bound.
    ''' </summary>
    Public Sub Listen(ByVal iPort As Integer)
        _Listener = New System.Net.Sockets.TcpListener(IPAddress.Any, iPort)
        _Listener.Start()

        '---listen for incoming connection requests---
        _thread = New Thread(AddressOf ConnectClient)
        _thread.Name = "TCPIP Connection Listener"
        _thread.Start()
    End Sub

    ''' <summary>
    ''' Loops for the thread's life. Each accepted socket is raised through NewClient on this
    ''' thread, so a slow handler delays the next accept. Errors inside the loop are swallowed and
    ''' the loop goes on.
    ''' </summary>
    Private Sub ConnectClient()
        Try
            While True
                Try
                    Dim client As System.Net.Sockets.TcpClient = _Listener.AcceptTcpClient
                    RaiseEvent NewClient(Me, New NewTcpClientEventArgs(client))
                Catch ex As ThreadAbortException
                    '---socket forced closed---
                Catch ex As Exception
                    '---do nothing---
                End Try
            End While
        Catch ex As ThreadAbortException
            '---socket forced closed---
        Catch ex As Exception
            Log.General.WriteError("TNetServer.ConnectClient - {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Aborts the accept thread, waits up to one second for it to end, then stops the listener. All
    ''' errors are swallowed here.
    ''' </summary>
    Public Sub Close()
        Try
            If Not _thread Is Nothing Then
                Try
                    If _thread.IsAlive Then
                        _thread.Abort()
                    End If
                Catch ex As ThreadAbortException
                Catch ex As Exception
                End Try
            End If
            If Not IsNothing(_thread) Then
                If _thread.IsAlive Then _thread.Join(1000)
                _thread = Nothing
            End If
            If Not _Listener Is Nothing Then _Listener.Stop()
        Catch ex As Exception
        End Try
    End Sub

End Class
