' Receives SIP messages over UDP or TCP sockets and hands them, decoded as UTF-8 text with their
' source endpoint, to subscribers of DataReceived. The base class owns a synchronized queue and
' one background thread. Each transport's socket callback calls ReceivedPacket, which enqueues the
' text and signals an event, and ProcessRequests drains the queue and raises DataReceived in
' enqueue order on that single thread. The UDP transport keeps one bound socket with a re-armed
' asynchronous receive. The TCP transport accepts connections, opens a new connection for every
' send, and tracks all of them in a locked list that a timer prunes. Close aborts the processing
' thread before each derived class releases its sockets.
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Net
Imports System.Timers
Imports System.Threading
Imports VelroTo.Common
Imports System.Text

Public MustInherit Class SIPTransport

    ''' <summary>
    ''' Enum names, not numbers, appear in Via headers, since SIPViaHeader formats the member
    ''' directly, giving for example SIP/2.0/UDP.
    ''' </summary>
    Public Enum TransportProtocol
        UDP = 1
        TCP = 2
    End Enum

    ''' <summary>
    ''' Base retransmission interval in milliseconds; TMax derives from it.
    ''' </summary>
    Public Shared ReadOnly Property T1 As Integer
        Get
            Return 500
        End Get
    End Property
    ''' <summary>
    ''' The maximum retransmit interval for non-INVITE requests and INVITE responses, SHOULD be 4 seconds, and is a value of T2.
    ''' </summary>
    ''' <remarks>
    ''' The maximum retransmit interval for non-INVITErequests and INVITE responses 
    ''' SHOULD be T2 seconds (4 seconds, Section 17). (RFC3261)
    ''' </remarks>
    Public Shared ReadOnly Property T2 As Integer
        Get
            Return 4000
        End Get
    End Property
    ''' <summary>
    ''' This is the maximum retransmit interval for all messages. (RFC3261)
    ''' </summary>
    Public Shared ReadOnly Property TMax As Integer
        Get
            ' 64 times T1, so 500 * 64 = 32000 ms.
            Return T1 * 64
        End Get
    End Property

#Region "Abstract functions"

    ''' <summary>
    ''' Send Datagram to single destination
    ''' </summary>
    ''' <param name="dgram">Datagram to be sent</param>
    ''' <param name="destination">Destination address and port</param>
    ''' <remarks>
    ''' Send out dgram message to given destination
    ''' </remarks>
    Public MustOverride Sub SendPacket(ByVal dgram As Byte(), ByVal destination As IPEndPoint)
    ''' <summary>
    ''' Flag showing if transport is Unreliable.
    ''' </summary>
    ''' <remarks>
    ''' 1	            0
    ''' Message         -
    ''' External        -
    ''' Path Determined -
    ''' Port Determined -
    ''' User Input      -
    ''' Next layer      state machine
    ''' UDP	            Null
    ''' </remarks>
    Public MustOverride ReadOnly Property UnreliableTransport() As Boolean
    ''' <summary>
    ''' Set high priority thread waiting for received datagram to enter event queue
    ''' </summary>
    ''' <value>Not running by default - server start that, clients won't use that</value>
    ''' <returns>Current value</returns>
    ''' <remarks>
    ''' Not running by default - server start that, clients won't use that
    ''' </remarks>
    Public MustOverride Property Enabled() As Boolean

#End Region

    ''' <summary>
    ''' Data Received event handler
    ''' </summary>
    ''' <param name="sender">Event sender, [SIPTransport]</param>
    ''' <param name="e">Arguments with Received datagram and source address</param>
    ''' <remarks>
    ''' Data passed by this event are translate into SIPTransportConnection object
    ''' and then passed for processing to the upper level layer
    ''' </remarks>
    Public Event DataReceived As EventHandler(Of UADataReceivedEventArgs)
    ''' <summary>
    ''' Socket callback threads and the single processing thread both touch this queue, so all
    ''' access goes through the synchronized wrapper below rather than this raw instance.
    ''' </summary>
    Private rcvdDataQueue As New Queue
    Private safeQueue As Queue = Queue.Synchronized(rcvdDataQueue)
    Private receivedProcessingThread As Thread = New Thread(AddressOf ProcessRequests)
    ''' <summary>
    ''' Auto-reset, so one Set wakes the processing thread once; a Set made while it is still
    ''' draining makes the next WaitOne return at once, so no queued item waits for the timeout.
    ''' </summary>
    Private clientDataWaiting As AutoResetEvent = New AutoResetEvent(False)


    ''' <summary>
    ''' Starts the processing thread as soon as any derived transport is built, before the derived
    ''' constructor opens its socket; as a background thread it does not keep the process alive on
    ''' exit.
    ''' </summary>
    Friend Sub New()
        receivedProcessingThread.Name = "SIP Transport RequestProcessing"
        receivedProcessingThread.IsBackground = True
        receivedProcessingThread.Priority = ThreadPriority.AboveNormal
        receivedProcessingThread.Start()
    End Sub

    ''' <summary>
    ''' Insert received packet into queue
    ''' </summary>
    ''' <param name="dgram">datagram</param>
    ''' <param name="remoteEp">Remote Endpoint</param>
    ''' <remarks>
    ''' Should be called by derived classes when new packed arrived
    ''' </remarks>
    Protected Sub ReceivedPacket(ByVal dgram As Byte(), ByVal remoteEp As IPEndPoint)

        ' Decoding happens on the socket callback thread, so the queue holds text; invalid UTF-8
        ' bytes become replacement characters rather than raising.
        Dim str As String = System.Text.Encoding.UTF8.GetString(dgram)

        ' The level check avoids building the formatted string when verbose logging is off.
        If SIPClient.Log.Level >= TraceLevel.Verbose Then
            SIPClient.Log.WriteVerbose(String.Format("SIP Transport received from {0}: {1}", remoteEp.ToString, str))
        End If

        ' Enqueue comes before Set so that the woken thread finds the item.
        safeQueue.Enqueue(New ReceivedDataQueueItem(str, remoteEp))

        ' signalize waiting thread that data are waiting
        clientDataWaiting.Set()

        ' A backlog warning fired from 10 queued items upward, 10 itself included; it is not a
        ' limit and nothing is dropped.
        If safeQueue.Count >= 10 Then
            SIPClient.Log.WriteWarning("Recevied packets queue > 10, queueCount={0}, remoteEndPoint={1}", safeQueue.Count, remoteEp.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Runs for the lifetime of the transport on its own thread: it raises DataReceived for every
    ''' queued item, then sleeps on the event for up to 5000 ms, so subscribers run one at a time
    ''' and a slow handler delays every later message.
    ''' </summary>
    Private Sub ProcessRequests()
        ' A ThreadAbortException raised by Close is re-raised at the end of each catch block, so
        ' it escapes both loops and ends the thread.
        Try
            While True
                Try
                    While safeQueue.Count > 0
                        Dim item As ReceivedDataQueueItem = DirectCast(safeQueue.Dequeue, ReceivedDataQueueItem)
                        Try
                            ' The per-item catch means one failing subscriber logs an error while
                            ' the remaining queued items are still delivered.
                            RaiseEvent DataReceived(Me, New UADataReceivedEventArgs(item.Data, item.EndPoint))
                        Catch threadAbort As ThreadAbortException
                            'do nothing
                        Catch ex As Exception
                            SIPClient.Log.WriteError("ProcessRequests - {0}", ex.ToString)
                        End Try
                    End While

                    ' The 5-second timeout makes the loop re-check the queue periodically even
                    ' without a signal.
                    clientDataWaiting.WaitOne(5000, False)
                Catch threadAbort As ThreadAbortException
                    'do nothing - will be handled by caller
                Catch ex As Exception
                    SIPClient.Log.WriteError("ProcessRequests - {0}", ex.ToString)
                End Try
            End While
        Catch threadAbort As ThreadAbortException
            'do nothing - will be handled by caller
        Catch ex As Exception
            SIPClient.Log.WriteError("ProcessRequests - {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Close this transport instance
    ''' </summary>
    ''' <remarks>
    ''' Close any transport related objects
    ''' </remarks>
    Public Overridable Sub Close()
        ' The Nothing check and reset make a second Close a no-op for the thread; derived
        ' overrides call this first so delivery stops before their sockets close.
        If Not receivedProcessingThread Is Nothing Then
            receivedProcessingThread.Abort()
            receivedProcessingThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pair of decoded text and sender endpoint held in the queue until the processing thread
    ''' raises it.
    ''' </summary>
    Private Class ReceivedDataQueueItem

        Private _Data As String
        Private _EndPoint As IPEndPoint

        Public Sub New(ByVal data As String, ByVal endPoint As IPEndPoint)
            _Data = data
            _EndPoint = endPoint
        End Sub

        Public ReadOnly Property Data() As String
            Get
                Return _Data
            End Get
        End Property

        Public ReadOnly Property EndPoint() As IPEndPoint
            Get
                Return _EndPoint
            End Get
        End Property

    End Class

End Class

''' <summary>
''' Connection-oriented transport: a listener on every local interface accepts inbound connections,
''' each send opens its own outbound connection, and every connection is wrapped in a SIPTcpClient
''' kept in clients until it disconnects, expires or the transport closes.
''' </summary>
Friend Class SIPTransportTCP
    Inherits SIPTransport

    Private tcpListener As TcpListener
    Private sipPort As Integer
    ''' <summary>
    ''' Guarded by clientsLock because accept callbacks, senders, disconnect events and the timer
    ''' thread all change it; Close sets it to Nothing.
    ''' </summary>
    Private clients As New List(Of SIPTcpClient)
    Private clientsLock As New Object

    Public Sub New(ByVal localPort As Integer)
        sipPort = localPort
        ' Init starts listening; the timer then checks for expired connections every 10 seconds.
        Init()
        _ClientCheckTimer.Start()
    End Sub

    Private Sub Init()
        ' IPAddress.Any binds every local interface on sipPort; Start throws if the port is
        ' already taken, and that exception leaves the constructor or the Enabled setter.
        tcpListener = New TcpListener(IPAddress.Any, sipPort)
        tcpListener.Start()
        ' Only one accept is outstanding at a time; the callback issues the next.
        tcpListener.BeginAcceptTcpClient(AddressOf tcpListener_ConnectionReceivedAsync, Nothing)
    End Sub

    ''' <summary>
    ''' Every call opens a fresh connection to destination and sends on it; replies arriving on that
    ''' connection reach ReceivedPacket through the handlers AddClient attaches.
    ''' </summary>
    Public Overrides Sub SendPacket(ByVal dgram As Byte(), ByVal destination As System.Net.IPEndPoint)
        Dim client As New TcpClient
        Dim clientw As New SIPTcpClient(client)
        ' Registered before Connect so the connection is tracked while connecting; on failure it
        ' is removed and disposed, and the original exception is rethrown to the caller.
        AddClient(clientw)
        Try
            client.Connect(destination)
        Catch
            ClientDisconnected(clientw)
            Throw
        End Try
        clientw.SendPacket(dgram)
    End Sub

#Region "TCP listener Callbacks"

    ''' <summary>
    ''' Completion of an asynchronous accept. The listener field is checked both before and after
    ''' EndAcceptTcpClient because Close or Enabled = False may set it to Nothing meanwhile; a
    ''' connection accepted at that moment is closed instead of tracked, and a stopped listener
    ''' surfaces as ObjectDisposedException, which ends the accept chain quietly.
    ''' </summary>
    Private Sub tcpListener_ConnectionReceivedAsync(ByVal ar As System.IAsyncResult)
        Try
            If tcpListener IsNot Nothing Then
                Dim remoteEp As IPEndPoint = Nothing
                Dim client As TcpClient = tcpListener.EndAcceptTcpClient(ar)
                If tcpListener Is Nothing Then
                    Try
                        SIPClient.Log.WriteLine("Newly connected client recevied during listener close")
                        client.GetStream.Close()
                        client.Close()
                        Exit Sub
                    Catch ex As Exception
                        SIPClient.Log.WriteLine("Closing newly connected client - " & ex.Message)
                        Exit Sub
                    End Try
                End If 'Me was closed

                If Not client Is Nothing Then
                    Dim clientWrapper As New SIPTcpClient(client)
                    AddClient(clientWrapper)
                End If
                ' Re-arms accepting so the listener keeps taking connections; it is skipped once
                ' the listener is closed, which ends the chain.
                tcpListener.BeginAcceptTcpClient(AddressOf tcpListener_ConnectionReceivedAsync, Nothing)
            End If 'tcpListener is nothing - close SIP client was called
        Catch ex As ObjectDisposedException 'stop receiving due close of object
            'do nothing
        Catch ex As Exception
            SIPClient.Log.WriteError("tcpListener_ConnectionReceivedAsync - {0}", ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Adds under the lock, then subscribes to the connection's data and disconnect events;
    ''' ClientDisconnected undoes both.
    ''' </summary>
    Private Sub AddClient(ByVal sipClient As SIPTcpClient)
        SyncLock clientsLock
            clients.Add(sipClient)
        End SyncLock
        AddHandler sipClient.DataReceived, AddressOf client_DataReceived
        AddHandler sipClient.Disconnected, AddressOf ClientDisconnected
    End Sub

#End Region


    ''' <summary>
    ''' Order: base Close stops delivery, the timer stops so it cannot prune a list about to be
    ''' cleared, the listener stops, then every tracked connection is disposed under the lock and
    ''' the list dropped.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
        _ClientCheckTimer.Stop()
        If Not tcpListener Is Nothing Then
            tcpListener.Stop()
            tcpListener = Nothing
        End If

        SyncLock clientsLock
            If Not clients Is Nothing Then
                For Each Client As SIPTcpClient In clients
                    Client.Dispose()
                Next
                clients = Nothing
            End If
        End SyncLock
    End Sub

    Public Overrides ReadOnly Property UnreliableTransport() As Boolean
        Get
            Return False
        End Get
    End Property

#Region "Clients events"

    ''' <summary>
    ''' Disconnected event handler; delegates to the overload below, which the expiry timer and
    ''' failed sends also use.
    ''' </summary>
    Private Sub ClientDisconnected(ByVal sender As Object, ByVal e As EventArgs)
        SIPClient.Log.WriteLine(sender.ToString & " - disconnected")
        ClientDisconnected(DirectCast(sender, SIPTcpClient))
    End Sub

    ''' <summary>
    ''' Unsubscribes before removing and disposing so the connection raises nothing further into
    ''' this transport; removing an entry already gone leaves the list unchanged.
    ''' </summary>
    Private Sub ClientDisconnected(ByVal client As SIPTcpClient)
        SIPClient.Log.WriteLine(client.ToString & " - remove client")
        RemoveHandler client.DataReceived, AddressOf client_DataReceived
        RemoveHandler client.Disconnected, AddressOf ClientDisconnected
        SyncLock clientsLock
            clients.Remove(client)
        End SyncLock
        client.Dispose()
    End Sub

    Private Sub client_DataReceived(ByVal sender As Object, ByVal e As SipTcpClientDataReceivedEventArgs)
        Dim client As SIPTcpClient = DirectCast(sender, SIPTcpClient)
        ' The source endpoint is the connection's remote end, so queued TCP items carry the peer
        ' address just as UDP datagrams do.
        ReceivedPacket(e.Data, client.RemoteEndPoint)
    End Sub

#End Region

    ''' <summary>
    ''' Runs on a timer thread every 10000 ms; the list is copied under the lock and walked outside
    ''' it, because ClientDisconnected takes the same lock and removes entries.
    ''' </summary>
    Private Sub ClientCheckTimer_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles _ClientCheckTimer.Elapsed

        Dim clientArr As SIPTcpClient()
        SyncLock clientsLock
            clientArr = clients.ToArray
        End SyncLock
        For i As Integer = 0 To clientArr.Length - 1
            Dim client As SIPTcpClient = clientArr(i)
            If client.ClientExpired Then
                SIPClient.Log.WriteLine(client.ToString & " - expired")
                ClientDisconnected(client)
            End If
        Next

    End Sub

    ''' <summary>
    ''' 10000 ms interval; WithEvents lets the Handles clause above attach ClientCheckTimer_Elapsed.
    ''' </summary>
    Private WithEvents _ClientCheckTimer As New System.Timers.Timer(10000)

    ''' <summary>
    ''' Reflects only whether the listener exists; turning it off stops new accepts but leaves
    ''' existing connections and the timer running, and turning it back on rebinds sipPort through
    ''' Init.
    ''' </summary>
    Public Overrides Property Enabled() As Boolean
        Get
            Return Not tcpListener Is Nothing
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If tcpListener Is Nothing Then
                    Init()
                End If
            Else
                If Not tcpListener Is Nothing Then
                    tcpListener.Stop()
                    tcpListener = Nothing
                End If
            End If
        End Set
    End Property
End Class

''' <summary>
''' Datagram transport over one UdpClient bound to sipPort, used for both sending and receiving;
''' receiving is a chain of BeginReceive calls, each callback issuing the next.
''' </summary>
Friend Class SIPTransportUDP
    Inherits SIPTransport

    Private udpClient As UdpClient
    Private sipPort As Integer

    Public Sub New(ByVal localPort As Integer)
        sipPort = localPort
        Init()
    End Sub

    ''' <summary>
    ''' Rebinds the port, closing any previous socket first and pausing 25 ms before reusing
    ''' sipPort; errors are logged rather than thrown, so callers check udpClient afterwards.
    ''' </summary>
    Private Sub Init()
        Try
            If Not udpClient Is Nothing Then
                Log.General.WriteError("Creating UDP client on port {0}, but first closing existing UDP client", sipPort)
                udpClient.Close()
                Thread.Sleep(25)
            End If
            udpClient = New UdpClient(sipPort)
            ' Sets the IP Don't Fragment flag on outgoing datagrams.
            udpClient.DontFragment = True
            udpClient.BeginReceive(AddressOf udpClient_DataReceivedAsync, Nothing)
        Catch ex As Exception
            Log.General.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Lazily recreates the socket if Enabled was turned off or Close ran; if recreation fails, the
    ''' datagram is not sent and the caller gets no error.
    ''' </summary>
    Public Overrides Sub SendPacket(ByVal dgram As Byte(), ByVal destination As System.Net.IPEndPoint)
        If udpClient Is Nothing Then
            Init()
            If udpClient Is Nothing Then
                Exit Sub
            End If
        End If
        udpClient.Send(dgram, dgram.Length, destination)
    End Sub

#Region "UDP Callback functions"

    ''' <summary>
    ''' Completion of one BeginReceive: EndReceive fills RemoteIpEndPoint with the sender, the
    ''' datagram is queued through ReceivedPacket and the next receive is issued; if Close ran in
    ''' between, udpClient is Nothing and the chain stops.
    ''' </summary>
    Private Sub udpClient_DataReceivedAsync(ByVal ar As IAsyncResult)
        Dim receiveErrorConsCount As Integer
        Try
            If Not udpClient Is Nothing Then
                Dim RemoteIpEndPoint As System.Net.IPEndPoint = Nothing

                Dim dgram As Byte() = udpClient.EndReceive(ar, RemoteIpEndPoint)
                If Not dgram Is Nothing Then
                    receiveErrorConsCount = 0
                    ReceivedPacket(dgram, RemoteIpEndPoint)
                End If

                If Not udpClient Is Nothing Then
                    udpClient.BeginReceive(AddressOf udpClient_DataReceivedAsync, Nothing)
                Else
                    Log.General.WriteLine("{0} - DataReceivedAsync - not continuing to receive - udp object is nothing", ToString)
                End If
            End If
        Catch ex As ObjectDisposedException
            'do nothing - socket was closed previously, but object is not disposed
        Catch ex As SocketException
            ' After a socket error the chain is re-armed through ContinueReceive while the count
            ' is under 3; otherwise no further receive is issued.
            receiveErrorConsCount += 1
            Log.General.WriteWarning("{0} - SocketException ({1}) - {2}", ToString, receiveErrorConsCount, ex.Message)
            If receiveErrorConsCount < 3 Then
                ContinueReceive()
            End If
        Catch ex As Exception
            receiveErrorConsCount += 1
            Log.General.WriteError("{0} ({1}) - {2}", ToString, receiveErrorConsCount, ex.ToString)
            If receiveErrorConsCount < 3 Then
                ContinueReceive()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Re-issues BeginReceive; if that call itself throws, the socket is rebuilt after a 1000 ms
    ''' pause.
    ''' </summary>
    Private Sub ContinueReceive()
        Try
            If Not udpClient Is Nothing Then
                udpClient.BeginReceive(AddressOf udpClient_DataReceivedAsync, Nothing)
            Else
                Log.General.WriteLine("{0} - DataReceivedAsync - not continuing to receive - udp object is nothing", ToString)
            End If
        Catch ex As Exception
            Log.General.WriteError("{0} - ContinueReceive - {1}", ToString, ex.ToString)
            'try recreate udp client and continue receive
            CreateUdpClient(1000)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks the calling callback thread for waitTime ms before Init rebinds the port, closing the
    ''' old socket first.
    ''' </summary>
    Private Sub CreateUdpClient(ByVal waitTime As Integer)
        Log.General.WriteWarning("{0} - recreating UDP client after {1}ms", ToString, waitTime)
        Thread.Sleep(waitTime)
        Init()
    End Sub

#End Region

    ''' <summary>
    ''' Base Close stops delivery first; closing the socket then ends the receive chain, and the
    ''' pending callback sees ObjectDisposedException or Nothing.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.Close()
        If Not udpClient Is Nothing Then
            udpClient.Close()
            udpClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' True because datagrams may be lost, so upper layers must retransmit.
    ''' </summary>
    Public Overrides ReadOnly Property UnreliableTransport() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Tied to the socket's existence: disabling closes it, and a later SendPacket recreates it
    ''' implicitly.
    ''' </summary>
    Public Overrides Property Enabled() As Boolean
        Get
            Return Not udpClient Is Nothing
        End Get
        Set(ByVal value As Boolean)
            If value Then
                If udpClient Is Nothing Then
                    Init()
                End If
            Else
                If Not udpClient Is Nothing Then
                    udpClient.Close()
                    udpClient = Nothing
                End If
            End If
        End Set
    End Property

End Class

''' <summary>
''' Payload of DataReceived: message text already decoded as UTF-8 and the endpoint it came from;
''' only this assembly constructs it.
''' </summary>
Public Class UADataReceivedEventArgs
    Inherits EventArgs

    Private _data As String
    Private _endPoint As IPEndPoint

    Friend Sub New(ByVal data As String, ByVal endPoint As IPEndPoint)
        _data = data
        _endPoint = endPoint
    End Sub

    Public ReadOnly Property Data() As String
        Get
            Return _data
        End Get
    End Property

    Public ReadOnly Property EndPoint() As IPEndPoint
        Get
            Return _endPoint
        End Get
    End Property
End Class
