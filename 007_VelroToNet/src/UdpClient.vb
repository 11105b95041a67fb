Imports System.Net
Imports System.Net.Sockets
Imports VelroTo.Common
Imports System.ComponentModel

''' <summary>
''' Both public constructors check the licence through this provider before any socket is
''' opened.
''' </summary>
<LicenseProvider(GetType(VelroTo.Common.BBLicenseProvider))> _
Public Class UdpClient
    Implements IDisposable

    ''' <summary>
    ''' Shared, so every instance writes to the same log source.
    ''' </summary>
    Friend Shared log As SwitchLog = New SwitchLog("UdpClient", "UdpClient", TraceLevel.Info, Common.Log.Instance)

    ''' <summary>
    ''' Strongly typed public usage of the UDPClient. Private use of the object so that we can use it how we want
    ''' </summary>
    ''' <remarks></remarks>
    Private WithEvents _Udp As System.Net.Sockets.UdpClient

    ''' <summary>
    ''' An event is raised whenever an UDP datagram is received. This should be used for asynchronous communication and is the preferred mode. In this instance the Read method is still available but should not be used
    ''' </summary>
    ''' <remarks></remarks>
    Public Event DataReceived As EventHandler(Of DataReceivedEventArgs)
    Public Event DataSent As EventHandler(Of DataSentEventArgs)

    ''' <summary>
    ''' Flag to track disposing state
    ''' </summary>
    ''' <remarks></remarks>
    Private disposed As Boolean = False

    ''' <summary>
    ''' Called only by the license provider. Do not use
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete("Only for use by license provider")> _
    Public Sub New() 'Used the license provider - make sure to check it is valid
        ' No socket is created here, so the send methods and LocalEndPoint need an instance
        ' built with a port.
        System.ComponentModel.LicenseManager.Validate(GetType(UdpClient))
    End Sub

    ''' <summary>
    ''' Default constructor requires a port to broadcast from
    ''' </summary>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Public Sub New(port As Integer)
        'Used the license provider - make sure to check it is valid
        System.ComponentModel.LicenseManager.Validate(GetType(UdpClient))
        'Create the underlying UDP stream
        _Udp = New System.Net.Sockets.UdpClient(port)
        'And start the asynchronous read event so that we are always receiving data
        _Udp.BeginReceive(AddressOf _Udp_OnReceive, Nothing)
    End Sub

    ''' <summary>
    ''' Re-opens the IP socket in asynchronous mode to check for any UDP packets 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub _Udp_OnReceive(ByVal ar As IAsyncResult)
        Try
            ' Close sets _Udp to Nothing. A receive callback that completes after closing ends
            ' here without asking for the next datagram.
            If _Udp Is Nothing Then
                log.WriteWarning(Me.ToString & " - not connected - aborting received data")
                Exit Sub
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.ToString)
            Exit Sub
        End Try

        Try
            Dim reply As Byte(), remoteEP As System.Net.IPEndPoint = Nothing
            ' This fills remoteEP with the sender, but only the payload is passed on in the
            ' event.
            reply = _Udp.EndReceive(ar, remoteEP)

            ' Zero-length datagrams are dropped without raising an event.
            If reply IsNot Nothing AndAlso reply.Length > 0 Then
                RaiseEvent DataReceived(Me, New DataReceivedEventArgs(reply))
            End If
            ' The next receive is started only after the handlers return, because they run on
            ' this callback thread. A slow handler delays further reads, and one that throws
            ' lands in the general catch below.
            If _Udp IsNot Nothing Then _Udp.BeginReceive(AddressOf _Udp_OnReceive, Nothing)
        Catch ex As ObjectDisposedException
            'Just means we have cleaned up the object
        Catch ex As Threading.ThreadAbortException
            'Dont care about this error because it just means we are closing the handler down
        Catch ex As Exception
            ' Starting another receive after logging keeps the listener running. If that call
            ' also fails, no further datagrams are read by this instance.
            Try
                log.WriteError("{0} - {1}", Me.ToString, ex.Message)

                'Added a subsequent begin receive to stop the thread terminating unexpectedly when an online client disconnects
                _Udp.BeginReceive(AddressOf _Udp_OnReceive, Nothing)

            Catch iex As Exception
                'cant use the logging object because the error may relate to that object
                System.Diagnostics.Trace.WriteLine(ex.ToString)
                System.Diagnostics.Trace.WriteLine(iex.ToString)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends Udp packet synchronously to the appropriate location
    ''' </summary>
    ''' <param name="dgram">datagram to be sent</param>
    ''' <param name="ipEndPoint">target IP address</param>
    ''' <remarks></remarks>
    Public Sub SendPacket(dgram As Byte(), ipEndPoint As IPEndPoint)
        'Synchronous send
        _Udp.Send(dgram, dgram.Length, ipEndPoint)
    End Sub

    ''' <summary>
    ''' Sends Udp packet asynchronously to the appropriate location. When the send is complete then the sent event will fire
    ''' </summary>
    ''' <param name="dgram">datagram to be sent</param>
    ''' <param name="ipEndPoint">target IP address</param>
    ''' <param name="state">state passed on with the sent event</param>
    ''' <remarks></remarks>
    Public Sub SendPacketAsync(dgram As Byte(), ipEndPoint As IPEndPoint, state As Object)
        ' The state object is handed back unchanged as the DataSent argument.
        _Udp.BeginSend(dgram, dgram.Length, ipEndPoint, New AsyncCallback(AddressOf _Monitor_SendPacketComplete), state)
    End Sub

    ''' <summary>
    ''' data has been sent - notify anyone who is interested
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub _Monitor_SendPacketComplete(ByVal ar As IAsyncResult)
        Try
            ' If EndSend throws, the error goes to the general log and DataSent is not raised.
            _Udp.EndSend(ar)
            log.WriteVerbose(Me.ToString & " - SendPacketComplete")

            'Notify anyone whis interested
            RaiseEvent DataSent(Me, New DataSentEventArgs(ar.AsyncState))
        Catch ex As Exception
            Common.Log.General.WriteError("{0} - SendPacketComplete failed - {1}", Me.ToString, ex.Message)
        End Try
    End Sub

    ''' <summary>
    '''  This is obsolete. Use dispose instead
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' Can be called more than once; later calls do nothing. A pending receive callback
        ' then sees Nothing and stops.
        If _Udp IsNot Nothing Then
            _Udp.Close()
            _Udp = Nothing
        End If
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then

            ' Only the managed socket is held, so nothing is released when disposing is False.
            If disposing Then
                Close()
            End If

        End If
        disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property LocalEndPoint() As System.Net.IPEndPoint
        Get
            ' Throws if the socket was closed or never created.
            Return _Udp.Client.LocalEndPoint
        End Get
    End Property
End Class
