' Drives a scripted Telnet session over a raw socket. Connect starts a receive loop that answers
' option negotiation and strips some terminal escape sequences. The remaining text goes both to an
' echo buffer and to a full session log. Callers script the session with SendMessage and the
' WaitFor overloads, which poll the echo buffer every millisecond until the expected text shows up
' or the timeout in seconds runs out. The echo buffer is shared between the receive callback and
' the waiting thread under am_EchoLock. The session log also records outgoing messages and can be
' searched with FindStringBetween. Connect must run before any send or wait.
Option Strict On
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports VelroTo.Common

Public Class TelnetClient

    Friend Shared _log As New SwitchLog("Telnet", "Telnet", TraceLevel.Info, Log.Instance)
    Private am_AsyncCallBack As AsyncCallback  'Delegate for Asynchronous results    
    Dim am_Port As Integer
    Dim am_IPAddress As IPAddress
    ''' <summary>
    ''' Seconds allowed for each WaitFor call. It is read at the start of each wait, so a change
    ''' affects only later waits.
    ''' </summary>
    Dim am_Timeout As Integer
    Dim am_socket As Socket
    ''' <summary>
    ''' 32767-byte buffer reused by every BeginReceive. Only one receive is outstanding at a time,
    ''' since the next starts only after the current chunk is processed.
    ''' </summary>
    Dim bytMessageBuffer(32766) As Byte
    ''' <summary>
    ''' Text received since the last successful single-string WaitFor; read and replaced only under
    ''' am_EchoLock.
    ''' </summary>
    Dim sbMsgEcho As New System.Text.StringBuilder
    Private ReadOnly am_EchoLock As New Object
    ''' <summary>
    ''' Received text plus a marker line for each sent message, kept until ClearSessionLog replaces
    ''' it.
    ''' </summary>
    Dim sbMsgSession As New System.Text.StringBuilder

    Public Sub New(ByVal Address As IPAddress, ByVal Port As Integer, ByVal CommandTimeout As Integer)
        am_IPAddress = Address
        am_Port = Port
        am_Timeout = CommandTimeout
    End Sub

    Public Property Timeout() As Integer
        Get
            Return Me.am_Timeout
        End Get
        Set(ByVal Value As Integer)
            Me.am_Timeout = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs on a socket callback thread for each completed receive and re-arms itself, so chunks
    ''' are handled strictly in arrival order.
    ''' </summary>
    Private Sub OnReceivedData(ByVal ar As IAsyncResult)
        Try
            Dim socket As Socket = CType(ar.AsyncState, Socket)
            Dim lngBytesReceived As Integer = socket.EndReceive(ar)
            If lngBytesReceived > 0 Then

                ' Code page 28591 maps each byte to the char with the same value, so byte 255
                ' becomes ChrW(255). SendTelnetString encodes back the same way, so bytes
                ' round-trip unchanged.
                Dim strReceived As String = RemoveBinaryCommand(Encoding.GetEncoding(28591).GetString(Me.bytMessageBuffer, 0, lngBytesReceived))
                ' Only negotiation at the very start of a chunk is consumed, three chars at a
                ' time. For example, bytes 255,253,1 followed by prompt text produce the reply
                ' 255,252,1 and leave the prompt text. Negotiation in mid-chunk, or split across
                ' two reads, stays in the text.
                While strReceived.StartsWith(CStr(ChrW(255))) AndAlso strReceived.Length >= 3
                    Dim cmd As String = strReceived.Substring(0, 3)
                    strReceived = strReceived.Remove(0, 3)

                    ' The second char picks the action: DO is refused by answering 252 with the
                    ' same option, WILL and WONT are only logged, and any other command is dropped
                    ' silently.
                    Select Case AscW(cmd(1))
                        Case 253
                            _log.WriteVerbose("{0} - Received DO command {1} - responding WONT", ToString(), AscW(cmd(2)))
                            ' Respond with WONT for command sent
                            SendTelnetString(CStr(ChrW(255)) & CStr(ChrW(252)) & cmd(2))
                        Case 251
                            _log.WriteVerbose("{0} - Received WILL command {1}", ToString(), AscW(cmd(2)))
                        Case 252
                            _log.WriteVerbose("{0} - Received WONT command {1}", ToString(), AscW(cmd(2)))
                    End Select
                End While

                If Not String.IsNullOrEmpty(strReceived) Then
                    ' Send Byte Commands
                    If strReceived.IndexOf("[c") <> -1 Then SendBinaryCommand(1)
                    If strReceived.IndexOf("[6n") <> -1 Then SendBinaryCommand(2)

                    _log.WriteVerbose("{0} - Received: '{1}'", ToString(), strReceived)
                    ' Store the data received.
                    SyncLock Me.am_EchoLock
                        Me.sbMsgEcho.Append(strReceived)
                    End SyncLock
                    Me.sbMsgSession.Append(strReceived)
                End If

                'receive the next set of data
                Dim cb As New AsyncCallback(AddressOf Me.OnReceivedData)
                ' The socket passed as state is the one this callback came from, so a read from a
                ' socket replaced by a later Connect keeps using its own socket.
                socket.BeginReceive(Me.bytMessageBuffer, 0, Me.bytMessageBuffer.Length, SocketFlags.None, cb, socket)
            Else
                ' The host closed its side, so the socket is shut down and closed and no more data
                ' arrives. Any wait in progress then runs until it times out.
                _log.WriteVerbose("{0} - Disconnected {1}", ToString(), socket.RemoteEndPoint)
                ' Close the connection
                socket.Shutdown(SocketShutdown.Both)
                socket.Close()
            End If
        Catch ex As ObjectDisposedException
            'Telnet disposed
        Catch ex As Exception
            _log.WriteError(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Sends synchronously on the socket from the last Connect, and throws if Connect was never
    ''' called.
    ''' </summary>
    Private Sub SendTelnetString(ByVal strText As String)
        Dim bytBuffer() As Byte
        bytBuffer = Encoding.GetEncoding(28591).GetBytes(strText)
        Me.am_socket.Send(bytBuffer, 0, bytBuffer.Length, SocketFlags.None)
    End Sub

    ''' <summary>
    ''' 1 selects the first reply and any other value selects the second. Sending through
    ''' SendMessage with no carriage return also puts the reply in the session log.
    ''' </summary>
    Private Sub SendBinaryCommand(ByVal WhichPart As Integer)
        ' ESC[?1;2c
        Dim strMsg As String
        If WhichPart = 1 Then
            Dim strMsgBuilder As New System.Text.StringBuilder
            strMsgBuilder.Append(Chr(27))
            strMsgBuilder.Append("[")
            strMsgBuilder.Append("?")
            strMsgBuilder.Append("1")
            strMsgBuilder.Append(";")
            strMsgBuilder.Append("2")
            strMsgBuilder.Append("c")
            strMsg = strMsgBuilder.ToString

        Else
            ' ESC[24;80R
            Dim strMsgBuilder As New System.Text.StringBuilder
            strMsgBuilder.Append(Chr(27))
            strMsgBuilder.Append("[")
            strMsgBuilder.Append("2")
            strMsgBuilder.Append("4")
            strMsgBuilder.Append(";")
            strMsgBuilder.Append("8")
            strMsgBuilder.Append("0")
            strMsgBuilder.Append("R")
            strMsg = strMsgBuilder.ToString
        End If

        SendMessage(strMsg, True) 'send the message
    End Sub

    ''' <summary>
    ''' Runs on every received chunk before negotiation is parsed. A few fixed sequences become |, [
    ''' or ], and others are removed. The bare ESC[0m removal comes last so the longer patterns that
    ''' contain it still match.
    ''' </summary>
    Private Function RemoveBinaryCommand(ByVal input As String) As String

        input = input.Replace(Chr(27) & "(0" & Chr(120) & " " & Chr(27) & "(B", "|")

        input = input.Replace(Chr(27) & "(0 " & Chr(120) & Chr(27) & "(B", "|")
        input = input.Replace(Chr(27) & ")0" & Chr(27) & "=" & Chr(27) & ">", "")
        input = input.Replace(Chr(27) & "[0m" & Chr(27) & ">", "")
        input = input.Replace(Chr(27) & "7" & Chr(27) & "[7m", "[")
        input = input.Replace(Chr(27) & "[0m*" & Chr(27) & "8" & Chr(27) & "[7m", "]")
        input = input.Replace(Chr(27) & "[0m", "")
        Return input
    End Function

    ''' <summary>
    ''' Closes any earlier socket, connects synchronously over IPv4 and starts the receive loop.
    ''' </summary>
    Public Sub Connect()
        If Me.am_socket IsNot Nothing Then Me.am_socket.Close()
        Me.am_socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Me.am_socket.Connect(New IPEndPoint(Me.am_IPAddress, Me.am_Port)) 'connect to the remote host
        Dim cb As New AsyncCallback(AddressOf Me.OnReceivedData)
        Me.am_socket.BeginReceive(Me.bytMessageBuffer, 0, Me.bytMessageBuffer.Length, SocketFlags.None, cb, Me.am_socket)
    End Sub

    Public Sub Disconnect()
        ' Throws if Connect was never called, since am_socket is still Nothing.
        Me.am_socket.Close()
    End Sub

    ''' <summary>
    ''' Case-insensitive substring search of the echo buffer, polled every millisecond. On a match
    ''' the whole buffer is discarded, including any text after the match. With Timeout 10 the
    ''' deadline is ten seconds after the call; after it passes, TimeoutException is thrown.
    ''' </summary>
    Public Function WaitFor(ByVal DataToWaitFor As String) As Boolean
        Dim dtTimeOut As Long = Date.Now.AddSeconds(CDbl(Me.am_Timeout)).Ticks
        Dim dtNow As Long = 0

        While True
            SyncLock Me.am_EchoLock
                If sbMsgEcho.ToString.ToLower.IndexOf(DataToWaitFor.ToLower) <> -1 Then
                    sbMsgEcho = New System.Text.StringBuilder
                    Return True
                End If
            End SyncLock
            dtNow = Date.Now.Ticks
            If dtNow > dtTimeOut Then
                Throw New TimeoutException("Timed Out waiting for : " & DataToWaitFor)
            End If
            Thread.Sleep(1)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Returns the index of a matched entry; when several match, the highest index wins because the
    ''' loop does not stop at the first. The echo buffer is not cleared here. A timeout throws
    ''' ApplicationException listing every awaited string.
    ''' </summary>
    Public Function WaitFor(ByVal DataToWaitFor As String()) As Integer
        Dim dtTimeOut As Long = Date.Now.AddSeconds(CDbl(Me.am_Timeout)).Ticks
        Dim dtNow As Long = 0
        Dim Index As Integer = -1
        While Index = -1
            dtNow = Date.Now.Ticks
            If dtNow > dtTimeOut Then
                Dim ErrMessage As New System.Text.StringBuilder
                For Each strData As String In DataToWaitFor
                    ErrMessage.AppendLine(strData)
                Next
                Throw New System.ApplicationException("Timed Out waiting for : " & ErrMessage.ToString)
            End If
            Thread.Sleep(1)

            SyncLock Me.am_EchoLock
                For intLoop As Integer = 0 To DataToWaitFor.Length - 1
                    If sbMsgEcho.ToString.ToLower.IndexOf(DataToWaitFor(intLoop).ToLower) <> -1 Then
                        Index = intLoop
                    End If
                Next
            End SyncLock
        End While
        Return Index
    End Function

    Public Sub SendMessage(ByVal Message As String, ByVal SuppressCarriageReturn As Boolean)
        ' Each overload records the message in the session log before sending. This one appends a
        ' carriage return unless SuppressCarriageReturn is True.
        sbMsgSession.Append(vbCrLf & "SENDING DATA ====> " & Message & vbCrLf)
        _log.WriteVerbose("{0} - Sending: {1}", ToString, Message)
        If Not SuppressCarriageReturn Then
            SendTelnetString(Message & vbCr)
        Else
            SendTelnetString(Message)
        End If
    End Sub

    Public Sub SendMessage(ByVal Message As String)
        sbMsgSession.Append(vbCrLf & "SENDING DATA ====> " & Message & vbCrLf)
        _log.WriteVerbose("{0} - Sending: {1}", ToString, Message)
        SendTelnetString(Message & vbCr)
    End Sub

    ''' <summary>
    ''' The terminator is sent as given and is logged in place of the trailing line break.
    ''' </summary>
    Public Sub SendMessage(ByVal Message As String, ByVal Terminator As String)
        sbMsgSession.Append(vbCrLf & "SENDING DATA ====> " & Message & Terminator)
        _log.WriteVerbose("{0} - Sending: {1}", ToString, Message)
        SendTelnetString(Message & Terminator)
    End Sub

    ''' <summary>
    ''' Always returns True; a prompt that never arrives shows up as the TimeoutException from
    ''' WaitFor, not as False.
    ''' </summary>
    Public Function WaitAndSend(ByVal WaitFor As String, ByVal Message As String) As Boolean
        Me.WaitFor(WaitFor)
        Me.SendMessage(Message)
        Return True
    End Function

    ''' <summary>
    ''' Returns 0 after a match; a timeout throws instead.
    ''' </summary>
    Public Function SendAndWait(ByVal Message As String, ByVal WaitFor As String) As Integer
        Me.SendMessage(Message)
        Me.WaitFor(WaitFor)
        Return 0
    End Function

    ''' <summary>
    ''' Returns the matched index from the array overload of WaitFor.
    ''' </summary>
    Public Function SendAndWait(ByVal Message As String, ByVal WaitFor As String()) As Integer
        Me.SendMessage(Message)
        Return Me.WaitFor(WaitFor)
    End Function

    Public Function SendAndWait(ByVal Message As String, ByVal WaitFor As String, ByVal Terminator As String) As Integer
        Me.SendMessage(Message, Terminator)
        Me.WaitFor(WaitFor)
        Return 0
    End Function

    Public Function SendAndWait(ByVal Message As String, ByVal WaitFor As String(), ByVal Terminator As String) As Integer
        Me.SendMessage(Message, Terminator)
        Return Me.WaitFor(WaitFor)
    End Function

    Public ReadOnly Property SessionLog() As String
        Get
            Return Me.sbMsgSession.ToString
        End Get
    End Property

    ''' <summary>
    ''' Replaces the builder, so a later FindStringBetween sees only text logged after this call.
    ''' </summary>
    Public Sub ClearSessionLog()
        sbMsgSession = New System.Text.StringBuilder
    End Sub

    ''' <summary>
    ''' Searches the session log case-insensitively. For a log holding "Serial: ABC123" with start
    ''' "serial:" and end vbCr, the start index is 0 + 7 = 7 and the end index is 14. The method
    ''' returns " ABC123" trimmed to "ABC123". If either string is missing, ReturnIfNotFound comes
    ''' back.
    ''' </summary>
    Public Function FindStringBetween(ByVal StartingString As String, ByVal EndingString As String, ByVal ReturnIfNotFound As String) As String
        Dim strSearchString As String = sbMsgSession.ToString
        Dim StartIndex As Integer = strSearchString.ToLower.IndexOf(StartingString.ToLower)
        If StartIndex = -1 Then Return ReturnIfNotFound
        StartIndex += StartingString.Length
        Dim EndIndex As Integer = strSearchString.ToLower.IndexOf(EndingString.ToLower, StartIndex)
        If EndIndex = -1 Then Return ReturnIfNotFound
        Return strSearchString.Substring(StartIndex, EndIndex - StartIndex).Trim
    End Function
  
End Class
