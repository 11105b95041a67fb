' Filters messages through a TraceSwitch by TraceLevel and forwards them to a FileLog, prefixed
' with the switch description. Every Write overload funnels into WriteLine(text, level), which
' compares the switch level with the message level and reports any failure through Trace instead
' of throwing. Format overloads go through SafeFormat, so a bad format string yields a placeholder
' message instead of an exception.
Imports System.Globalization

Public Class SwitchLog
    Private s As TraceSwitch
    Private targetLog As FileLog

    Public Sub New(ByVal switchName As String)
        ' Uses the switch name as its own description, Info as the default level and the shared
        ' Log.Instance as the target.
        Me.New(switchName, switchName, TraceLevel.Info, Log.Instance)
    End Sub

    Public Sub New(ByVal switchName As String, ByVal description As String, ByVal defaultValue As TraceLevel, ByVal logInstance As FileLog)
        If switchName Is Nothing Then Throw New System.ArgumentNullException("switchName")

        ' A missing or empty description falls back to the switch name.
        If description Is Nothing OrElse description.Length = 0 Then description = switchName
        targetLog = logInstance

        ' The description becomes the message prefix: "Net" is padded to ten characters and
        ' followed by " - ". The default level is passed by its name.
        s = New TraceSwitch(switchName, description.PadRight(10) & " - ", defaultValue.ToString())
    End Sub

    Public Sub WriteLine(ByVal text As String, ByVal level As TraceLevel)
        Try
            ' TraceLevel runs from Off=0 to Verbose=4, so a switch at Warning (2) passes Error (1)
            ' and Warning messages but drops Info (3) and Verbose.
            If CInt(s.Level) >= CInt(level) Then
                Dim msg As String = s.Description & text
                targetLog.WriteLine(msg, level)
            End If
        Catch ex As Exception
            ' A missing target shows up here as an exception from the call above, and in either
            ' branch nothing propagates to the caller.
            If targetLog Is Nothing Then
                Trace.WriteLine(String.Format("LogInstance is nothing - failed to write '{0}'", text))
            Else
                Trace.WriteLine("SwitchLog.WriteLine - " & ex.Message)
            End If
        End Try
    End Sub

    Public Sub WriteLine(ByVal text As String)
        WriteLine(text, TraceLevel.Info)
    End Sub

    Public Sub WriteLine(ByVal format As String, ByVal ParamArray args() As Object)
        ' This overload formats with the invariant culture, while the Verbose, Error and Warning
        ' format overloads use the current culture.
        WriteLine(SafeFormat(CultureInfo.InvariantCulture, format, args))
    End Sub


    Public Sub WriteVerbose(ByVal text As String)
        WriteLine(text, TraceLevel.Verbose)
    End Sub

    Public Sub WriteVerbose(ByVal format As String, ByVal ParamArray args() As Object)
        WriteLine(SafeFormat(format, args), TraceLevel.Verbose)
    End Sub

    Public Sub WriteError(ByVal text As String)
        WriteLine(text, TraceLevel.Error)
    End Sub

    Public Sub WriteError(ByVal format As String, ByVal ParamArray args() As Object)
        WriteLine(SafeFormat(format, args), TraceLevel.Error)
    End Sub

    Public Sub WriteWarning(ByVal text As String)
        WriteLine(text, TraceLevel.Warning)
    End Sub

    Public Sub WriteWarning(ByVal format As String, ByVal ParamArray args() As Object)
        WriteLine(SafeFormat(format, args), TraceLevel.Warning)
    End Sub

    Public Property Level() As TraceLevel
        Get
            Return s.Level
        End Get
        Set(ByVal Value As TraceLevel)
            s.Level = Value
        End Set
    End Property

    Private Function SafeFormat(ByVal format As String, ByVal ParamArray args() As Object) As String
        Dim s As String
        Try
            s = String.Format(format, args)
        Catch ex As Exception
            s = "UNABLE TO FORMAT ERROR STRING '" & format & "' with " & args.Length & " arguments supplied"
        End Try
        Return s
    End Function

    Private Function SafeFormat(ByVal culture As CultureInfo, ByVal format As String, ByVal ParamArray args() As Object) As String
        Dim s As String
        Try
            s = String.Format(CultureInfo.InvariantCulture, format, args)
        Catch ex As Exception
            s = "UNABLE TO FORMAT ERROR STRING '" & format & "' with " & args.Length & " arguments supplied"
        End Try
        Return s
    End Function
End Class
