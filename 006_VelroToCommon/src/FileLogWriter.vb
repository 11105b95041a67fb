' Appends timestamped lines to a daily log file from one background thread. QueueLine puts entries
' on a synchronized queue and signals an AutoResetEvent. The thread wakes on that signal or every
' five seconds, switches to a new dated file and prunes old ones when the day changes, then drains
' the queue. Close sets the closed flag, signals, and joins the thread, which writes any remaining
' entries before exiting. Write failures go to a separate emergency file with "e" after the date,
' and if that also fails, to Trace.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Globalization

''' <summary>
'''   Writes log lines to a file
''' </summary>
''' <remarks>
'''    Lines queued for logging are written to disk by a background thread
''' </remarks>
Class FileLogWriter
    Implements IDisposable
    Private _disposed As Boolean

    ''' <summary>
    ''' Nothing for a DateTime is its minimum value, so the first pass of the thread always sees a
    ''' day change and sets both file names.
    ''' </summary>
    Private _fileDate As DateTime = Nothing
    Private _logfilePath As String         ' Path to write log files
    Private _logfileNamePrefix As String   ' Plain name of file to write. Format is 'name1234-56-78.log'
    Private _archiveDays As Integer     ' How many day's log files to keep
    Private _logFilename As String      ' 'Name' & 'today in yyyy-MM-dd' & '.log'
    Private _emergencyLogFilename As String  ' 'Name' & 'today in yyyy-MM-dde' & '.log'
    ''' <summary>
    ''' The raw queue is only reached through _queueSync, because callers enqueue on their own
    ''' threads while the writer thread dequeues.
    ''' </summary>
    Private _queue As New Queue(20)
    Private _queueSync As Queue = Queue.Synchronized(_queue)
    ''' <summary>
    ''' The thread is created with the instance and started by the constructor; as a background
    ''' thread it does not keep the process alive.
    ''' </summary>
    Private _thread As New Thread(AddressOf ThreadWriteLines)
    Private _closed As Boolean
    ''' <summary>
    ''' Several QueueLine calls between waits collapse into one wake-up, which is enough because the
    ''' thread drains the whole queue each time.
    ''' </summary>
    Private _messageReady As New AutoResetEvent(False)
    Private _traceWrite As Boolean

    Public Sub New(ByVal path As String, ByVal filenameNamePrefix As String, ByVal archiveDays As Integer)
        MyBase.New()

        _logfilePath = path
        _logfileNamePrefix = filenameNamePrefix
        _archiveDays = archiveDays
        _thread.Name = String.Format(CultureInfo.CurrentCulture, "Log Writer {0}", path)

        _thread.IsBackground = True
        _thread.Priority = ThreadPriority.BelowNormal
        _thread.Start()
    End Sub

    Public Sub QueueLine(ByVal line As String)
        If _closed Then
            ' Once Close has run, lines are refused rather than queued where no thread would write
            ' them.
            Throw New InvalidOperationException(My.Resources.FileLogWriterClosed)
        End If

        If line Is Nothing Then
            Throw New ArgumentNullException("line")
        End If

        Try
            ' The entry captures the time and thread id at queue time, not at write time.
            _queueSync.Enqueue(New FileLogWriterEntry(line))
            _messageReady.Set()

        Catch ex As Exception
            WriteEmergencyLine(String.Format("Failed to enqeue entry - {0} ({1})", line, ex.Message))
        End Try
    End Sub

    Public Property TraceWrite() As Boolean
        Get
            Return _traceWrite
        End Get
        Set(ByVal value As Boolean)
            _traceWrite = value
        End Set
    End Property

    Private Sub ThreadWriteLines()
        Try
            Do
                Try
                    ' The day check runs at the top of every pass, so after midnight the next
                    ' entry goes to the new prefix plus "yyyy-MM-dd.log" file.
                    If _fileDate <> Today Then
                        _logFilename = FileName(Format(Today, "yyyy-MM-dd"))
                        _emergencyLogFilename = FileName(Format(Today, "yyyy-MM-dd") & "e")

                        Try
                            ' Delete log files older than x days
                            DeleteOldLogFiles("????-??-??")
                            ' The two patterns match the normal files and the emergency files,
                            ' whose date is followed by "e".
                            DeleteOldLogFiles("????-??-??e")
                        Catch ex As Exception
                            WriteEmergencyLine(ex.ToString)
                        End Try
                        _fileDate = Today

                        ' Write start header
                        WriteLine(New FileLogWriterEntry(String.Format("Application Version: {0},  OS: {1} {2}", _
                            My.Application.Info.Version, My.Computer.Info.OSFullName, My.Computer.Info.OSVersion)))
                    End If

                    ' The whole queue is drained on each wake-up, because one signal may stand for
                    ' many entries.
                    While _queueSync.Count > 0
                        Dim entry As FileLogWriterEntry = CType(_queueSync.Dequeue, FileLogWriterEntry)

                        WriteLine(entry)
                    End While
                Catch ex As Exception
                    WriteEmergencyLine(ex.ToString)
                End Try

                ' The closed flag is checked after a drain, and entries queued in between are
                ' still written before the thread ends.
                If _closed Then
                    While _queueSync.Count > 0
                        WriteLine(CType(_queueSync.Dequeue, FileLogWriterEntry))
                    End While
                    Return
                End If

                ' Wait for a new entry
                _messageReady.WaitOne(5000, False)
            Loop
        Catch ex As Exception
            WriteEmergencyLine(ex.ToString)
        End Try
    End Sub

    Private Sub WriteLine(ByVal entry As FileLogWriterEntry)
        ' A multi-line entry is split on CR/LF; only the first line gets the time and thread
        ' prefix and the rest get a fixed indent.
        Dim aLine() As String = Split(entry.Line, ControlChars.NewLine)

        Dim sb As New StringBuilder(100)
        sb.AppendFormat("{0:HH:mm:ss.fff} - ", entry.Time)
        ' The thread id is padded to four digits, so thread 7 writes "12:00:01.250 - 0007 - text".
        sb.AppendFormat("{0:0000} - ", entry.ThreadId)
        sb.AppendLine(aLine(0))

        For i As Integer = 1 To aLine.Length - 1
            sb.Append("                                                ")
            sb.AppendLine(aLine(i))
        Next
        Dim msg As String = sb.ToString

        Try
            If TraceWrite Then
#If TRACE Then
                Trace.Write(msg)
#End If
            End If
            ' Each entry is appended with its own open and close of the file, so nothing is held
            ' open between writes.
            My.Computer.FileSystem.WriteAllText(_logFilename, msg, True)

        Catch ex As Exception
            Trace.WriteLine(String.Format("Failed to write to {0} - {1}", _logFilename, ex.Message))
            sb.AppendFormat(" ({0})", ex.Message)
            sb.AppendLine()
            ' The failed line and the error go to the emergency file with the trailing CR/LF
            ' trimmed, because WriteEmergencyLine adds its own.
            WriteEmergencyLine(sb.ToString.TrimEnd(New Char() {ControlChars.CrLf(0), ControlChars.CrLf(1)}))
        End Try
    End Sub

    Private Sub DeleteOldLogFiles(ByVal searchPattern As String)
        Dim files As String() = Directory.GetFiles(_logfilePath, _
            NameWithExtension(searchPattern))

        If Not IsNothing(files) Then
            For Each file As String In files
                ' Mid is 1-based, and a path of length L ends with a 10-character date plus
                ' ".log". The date therefore starts at L-13 for the plain pattern, and at L-14 for
                ' the 11-character "e" pattern, where the "e" adds one. For example, a
                ' 40-character plain path has its date at position 27.
                Dim dateStart As Integer = file.Length - searchPattern.Length - 3
                If IsDate(Mid(file, dateStart, 10)) Then
                    Dim d As Date = CDate(Mid(file, dateStart, 10))

                    ' With archiveDays at 7, a file dated 8 days back is deleted and one dated 7
                    ' days back is kept.
                    If DateDiff(DateInterval.Day, d, Today) > _archiveDays Then
                        ' Each deletion is recorded in the current day's log file.
                        WriteLine(New FileLogWriterEntry("           - Deleting log file " & file))
                        System.IO.File.Delete(file)
                    End If
                End If
            Next
        End If
    End Sub

    Private Function FileName(ByVal datePart As String) As String
        Return _logfilePath & "\" & NameWithExtension(datePart)
    End Function

    Private Function NameWithExtension(ByVal datePart As String) As String
        Return _logfileNamePrefix & datePart & ".log"
    End Function

    ''' <summary>
    ''' The flag is set before the event, so the woken thread sees it after its final drain; Join
    ''' then blocks the caller until the queue is written.
    ''' </summary>
    Public Sub Close()
        _closed = True
        _messageReady.Set() ' release thread
        If _thread IsNot Nothing Then _thread.Join()
        _thread = Nothing
    End Sub

    Public Sub WriteEmergencyLine(ByVal text As String)
        Try
            ' Emergency lines are appended raw with a CR/LF, without the time and thread prefix.
            My.Computer.FileSystem.WriteAllText(_emergencyLogFilename, text & ControlChars.CrLf, True)
        Catch ex As Exception
            Trace.WriteLine(String.Format("Failed emergency write to {0} - {1}", _emergencyLogFilename, ex.Message))
        End Try
    End Sub

    Public ReadOnly Property LogFileName() As String
        Get
            Return _logFilename
        End Get
    End Property

    ''' <summary>
    ''' Releases the resources used by the <see cref="FileLogWriter"/>.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ' Dispose runs Close only once, however often it is called.
                Me.Close()
            End If
        End If
        Me._disposed = True
    End Sub

    ''' <summary>
    ''' Releases all resources used by the <see cref="FileLogWriter"/>.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

''' <summary>
''' An immutable snapshot of one log line: its text, its creation time and the managed thread id of
''' the code that queued it.
''' </summary>
Class FileLogWriterEntry
    Private _time As DateTime
    Private _text As String
    Private _threadId As Integer

    Public Sub New(ByVal line As String)
        MyBase.New()

        _time = Now
        _text = line
        _threadId = Thread.CurrentThread.ManagedThreadId
    End Sub

    Public ReadOnly Property Time() As DateTime
        Get
            Return _time
        End Get
    End Property

    Public ReadOnly Property Line() As String
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property ThreadId() As Integer
        Get
            Return _threadId
        End Get
    End Property
End Class
