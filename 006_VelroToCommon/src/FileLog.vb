' Front end for a log file. It wraps one FileLogWriter, prefixes each line with its trace level
' and brackets the log with start and end banner lines. Constructing it with a path starts the
' writer, which writes queued lines on its own thread. Close queues the end banner, waits for the
' writer to finish and then drops it, after which WriteLine only reports to Trace. The
' parameterless constructor validates the license but creates no writer.
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
'''   Writes log files
''' </summary>
''' <remarks>
'''   Entries logged with a <see cref="Tracelevel"/> of <see cref="Tracelevel.Off"/> <b>Or</b> lower than your 
'''   config tracelevel will be ignored
''' </remarks>
<LicenseProvider(GetType(BBLicenseProvider))> Public Class FileLog
    Implements IDisposable
    Private _disposed As Boolean
    Private _fileLogWriter As FileLogWriter

    Private _logFilePath As String

    Public Sub New()
        MyBase.New()

        ' Validate throws if the license provider grants no valid license, so no instance exists
        ' without one.
        LicenseManager.Validate(GetType(FileLog))
    End Sub

    Public Sub New(ByVal path As String, ByVal filenameMask As String, ByVal archiveDays As Integer)
        Me.New()

        _logFilePath = path
        _fileLogWriter = New FileLogWriter(path, filenameMask, archiveDays)
        ' The start banner is queued before any caller line, so it always heads this session's
        ' entries.
        _fileLogWriter.QueueLine("")
        _fileLogWriter.QueueLine("Log started")
        _fileLogWriter.QueueLine("===========")
    End Sub

    Public Sub WriteLine(ByVal text As String, ByVal level As TraceLevel)
        Try
            ' The level name is padded to ten characters, so Info gives "Info      - text".
            _fileLogWriter.QueueLine(level.ToString.PadRight(10) & " - " & text)
        Catch ex As Exception
            ' Once Close has set the writer to Nothing, the failed call lands here and is reported
            ' to Trace instead of being thrown to the caller.
            If _fileLogWriter Is Nothing Then
                Trace.WriteLine(String.Format("FileLogWriter is closed - failed to write '{0}'", text))
            Else
                Trace.WriteLine("FileLog.WriteLine - " & ex.Message)
            End If
        End Try
    End Sub

    Public Sub WriteLine(ByVal text As String)
        WriteLine(text, TraceLevel.Info)
    End Sub

    ''' <summary>
    ''' The arguments are formatted with the current culture and always logged at Info level.
    ''' </summary>
    Public Sub WriteLine(ByVal format As String, ByVal ParamArray args() As String)
        WriteLine(String.Format(CultureInfo.CurrentCulture, format, args), TraceLevel.Info)
    End Sub

    ''' <summary>
    ''' This property, like LogFileName, needs a live writer: it is only usable after the path
    ''' constructor and before Close.
    ''' </summary>
    Public Property TraceWrite() As Boolean
        Get
            Return _fileLogWriter.TraceWrite
        End Get
        Set(ByVal value As Boolean)
            _fileLogWriter.TraceWrite = value
        End Set
    End Property

    Public ReadOnly Property LogFileFolder() As String
        Get
            Return _logFilePath
        End Get
    End Property

    Public ReadOnly Property LogFileName() As String
        Get
            Return _fileLogWriter.LogFileName
        End Get
    End Property

    Public Sub Close()
        ' Close LogFileWriter
        If _fileLogWriter IsNot Nothing Then
            _fileLogWriter.QueueLine("=========")
            _fileLogWriter.QueueLine("Log ended")
            _fileLogWriter.QueueLine("")

            ' The writer's Close blocks until its thread has written the queue, so the end banner
            ' is on disk before this returns.
            _fileLogWriter.Close()
            _fileLogWriter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Releases the resources used by the <see cref="FileLog"/>.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing Then
                ' Close is safe to repeat, because the writer is set to Nothing after the first
                ' call.
                Me.Close()
            End If
        End If
        Me._disposed = True
    End Sub

    ''' <summary>
    ''' Releases all resources used by the <see cref="FileLog"/>.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
