Imports System.Net.Sockets
Imports VelroTo.Common

''' <summary>
''' Encapsulates calls that manages the connection from a remote client 
''' connected via TCP to the transport
''' </summary>
Public Class SIPTcpClient
    Implements IDisposable

    Private _Disposed As Boolean = False ' Are we disposed yet

    ''' <summary>
    ''' Tcp connection
    ''' </summary>
    ''' <remarks></remarks>
    Private _TcpClient As TcpClient

    ''' <summary>
    ''' The data stream for the connection
    ''' </summary>
    ''' <remarks></remarks>
    Private _Stream As NetworkStream

    ''' <summary>
    ''' Store asynchronous read objects
    ''' </summary>
    ''' <remarks></remarks>
    Private _Buffer As Byte() = New Byte(4999) {}

    ''' <summary>
    ''' Time of last valid packet received. We can use this to see if we expire when we haven't heard
    ''' anything in the past 64 * t1 due to no data for 60 seconds.
    ''' </summary>
    ''' <remarks>
    ''' Not used for UDP communications
    ''' </remarks>
    Private _LastPacketReceived As DateTime = Now

    ''' <summary>
    ''' Establish a new tcp client - used in response to a remote client connecting via the remote
    ''' tcp listener
    ''' </summary>
    ''' <param name="tcp"></param>
    ''' <remarks></remarks>
    Sub New(ByVal tcp As TcpClient)
        _TcpClient = tcp
        _Stream = tcp.GetStream
        _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ReceivePacketComplete, Nothing)
    End Sub

    ''' <summary>
    ''' End connection to the remote tcp client, as it's disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Public Event Disconnected As EventHandler

    ''' <summary>
    ''' Received data from remote SIP connection
    ''' </summary>
    ''' <remarks></remarks>
    Public Event DataReceived As EventHandler(Of SipTcpClientDataReceivedEventArgs)

    ''' <summary>
    ''' Near-generic method used to send a packet to a remote SIP client
    ''' </summary>
    ''' <param name="dgram"></param>
    ''' <remarks></remarks>
    Public Sub SendPacket(ByVal dgram As Byte())
        ' ==============================================================================
        '   Function    : SendPacket
        '
        ' Description   : Send the datagram over the internet
        ' ==============================================================================

        ' Send the message
        _Stream.BeginWrite(dgram, 0, dgram.Length, AddressOf SendPacketComplete, Nothing)

    End Sub

    ''' <summary>
    ''' Callback for async write after sending a message to the internet
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub SendPacketComplete(ByVal ar As IAsyncResult)

        Try
            _Stream.EndWrite(ar)
        Catch ex As Exception
            Log.General.WriteError(Me.ToString & " - SendPacketComplete failed - " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Callback for async read when receiving a message from the internet over TCP
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub ReceivePacketComplete(ByVal ar As IAsyncResult)

        Try
            If (_TcpClient Is Nothing) OrElse (Not _TcpClient.Connected) Then
                Return
            End If

            Dim Read As Integer = _Stream.EndRead(ar)
            If (Read > 0) Then

                ' ==============================================================================
                '   Update the timestamp since we're receiving something
                ' ==============================================================================

                _LastPacketReceived = Now

                ' ==============================================================================
                '   Assume all data is for the SIP layer
                ' ==============================================================================

                Dim message(Read - 1) As Byte
                Array.Copy(_Buffer, 0, message, 0, Read)
                RaiseEvent DataReceived(Me, New SipTcpClientDataReceivedEventArgs(message))

            Else

                ' ==============================================================================
                '   Empty read normally indicates a close
                ' ==============================================================================

                RaiseEvent Disconnected(Me, EventArgs.Empty)

            End If

            ' ==============================================================================
            '   Read again
            ' ==============================================================================

            _Stream.BeginRead(_Buffer, 0, _Buffer.Length, AddressOf ReceivePacketComplete, Nothing)

        Catch ex As IO.IOException

            ' ==============================================================================
            '   Connection has ended
            ' ==============================================================================

        Catch ex As Exception

            ' ==============================================================================
            '   Otherwise log the error (obviously this should not happen)
            ' ==============================================================================

            Log.General.WriteError("{0} - DataReceivedAsync - {1}", Me.ToString, ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Close this interface
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close()
        ' ==============================================================================
        '   Function    : Close
        '
        ' Description   : Releases resources - marks the interface as closed
        ' ==============================================================================

        If (_TcpClient IsNot Nothing) Then
            _Stream.Close()
            _TcpClient.Close()
            _TcpClient = Nothing
            _Stream = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Useful for knwoing the IP address and port the request came from
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RemoteEndPoint() As System.Net.IPEndPoint
        Get
            Return CType(_TcpClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
        End Get
    End Property

    ''' <summary>
    ''' Time out TCP connections that haven't anything received after a 
    ''' T1 * 64.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ClientExpired() As Boolean
        Get
            If _LastPacketReceived.AddMilliseconds(SIPTransport.TMax) < Now Then
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Protected implementation of Dispose pattern.
    ''' </summary>
    ''' <param name="disposing">Whether or not disposing of this object</param>
    ''' <remarks>Subclasses should override this method to dispose of any resources
    ''' allocated to *this* object.</remarks>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _Disposed Then
            If disposing Then

                ' ==============================================================================
                '   Dispose of resources held by *this* object
                ' ==============================================================================

                Me.Close()

            End If

        End If
        _Disposed = True
    End Sub

End Class

''' <summary>
''' Event arguments used to inform of a sip message received via the tcp client
''' </summary>
''' <remarks></remarks>
Public Class SipTcpClientDataReceivedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Stores the data received
    ''' </summary>
    ''' <remarks></remarks>
    Private _Data As Byte()

    ''' <summary>
    ''' Create a new instance
    ''' </summary>
    ''' <param name="data"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal data As Byte())
        _Data = data
    End Sub

    ''' <summary>
    ''' The data received
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Data() As Byte()
        Get
            Return _Data
        End Get
    End Property

End Class
