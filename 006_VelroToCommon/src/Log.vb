Imports System.ComponentModel
Imports System.Configuration

''' <summary>
''' Represents the method that handles a log line event
''' </summary>
Public Delegate Sub LogLineEventHandler(ByVal sender As Object, ByVal e As LogLineEventArgs)

''' <summary>
'''   Provides the current <see cref="SwitchLog"/> for logging from the VelroTo.Common library
''' </summary>
Public NotInheritable Class Log
    ' Log File
    Private Shared _log As SwitchLog
    Private Shared _logFile As FileLog

    ''' <summary>
    '''   Creates the logging singletons <see cref="FileLog"/> and <see cref="SwitchLog"/>
    ''' </summary>
    ''' <remarks>
    '''   Uses the application setting "LogPath" falling back to <see cref="CommonApplicationData"/>.  If the path
    '''   is readonly then the <see cref="CommonApplicationData"/> path is used if it is writeable else the
    '''   <see cref="System.IO.Path.GetTempPath">temporary path</see> will be used.
    ''' </remarks>
    Public Shared Sub CreateInstance()
        Dim path As String

        Try
            path = ConfigurationManager.AppSettings("LogPath")
            If path Is Nothing Then
                path = CommonApplicationData
            End If

            CreateInstance(path)
        Catch ex As Exception
            path = CommonApplicationData
            CreateInstance(path)
            _logFile.WriteLine(ex.ToString, TraceLevel.Error)
        End Try
    End Sub

    Public Shared ReadOnly Property ProductName() As String
        Get
            If My.Application.Info.ProductName Is Nothing OrElse _
                    My.Application.Info.ProductName.Length = 0 Then
                Return My.Application.Info.AssemblyName
            Else
                Return My.Application.Info.ProductName
            End If
        End Get
    End Property

    Public Shared Sub CreateInstance(ByVal path As String)
        CreateInstance(path, ProductName & " ", 7)
    End Sub

    Public Shared Sub CreateInstance(ByVal path As String, ByVal filenameNamePrefix As String, ByVal archiveDays As Integer)
        ' Check path writeability
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32NT
                If Not IsPathWriteable(path) Then
                    If Not IsPathWriteable(CommonApplicationData) Then
                        Trace.WriteLine(String.Format("'{0}' and '{1}' directories readonly - writing logs to temp folder", _
                            path, CommonApplicationData))
                        path = My.Computer.FileSystem.SpecialDirectories.Temp
                    Else
                        Trace.WriteLine(String.Format("'{0}' readonly - writing logs to common application data", _
                            path))
                        path = CommonApplicationData
                    End If
                End If
        End Select

        ' Create the logger
        _logFile = New FileLog(path, filenameNamePrefix, archiveDays)
        _log = New SwitchLog("General", "", TraceLevel.Info, _logFile)
    End Sub

    Private Shared Function IsPathWriteable(ByVal path As String) As Boolean
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32NT
                ' Check file system permissions (Fix for ticket #2659)
                Dim ownPrincipal As New System.Security.Principal.WindowsPrincipal( _
                    System.Security.Principal.WindowsIdentity.GetCurrent)
                ' Get all access rules for the folder
                Dim dSecurity As System.Security.AccessControl.DirectorySecurity = _
                    IO.Directory.GetAccessControl(path, System.Security.AccessControl.AccessControlSections.Access)
                Dim rules As System.Security.AccessControl.AuthorizationRuleCollection = _
                dSecurity.GetAccessRules(True, True, _
                GetType(System.Security.Principal.NTAccount))

                Dim rule As System.Security.AccessControl.FileSystemAccessRule
                For Each rule In rules
                    ' If the user has write access to the folder, return true
                    If ownPrincipal.IsInRole(rule.IdentityReference.Value) AndAlso _
                        (rule.FileSystemRights And System.Security.AccessControl.FileSystemRights.Write) Then

                        Return True
                    End If
                Next
            Case Else
                Return True
        End Select
    End Function

    Public Shared Sub CloseInstance()
        _log = Nothing
        If Not _logFile Is Nothing Then
            _logFile.Close()
            _logFile.Dispose()
            _logFile = Nothing
        End If
    End Sub

    Public Shared ReadOnly Property General() As SwitchLog
        Get
            Return _log
        End Get
    End Property

    Public Shared ReadOnly Property Instance() As FileLog
        Get
            Return _logFile
        End Get
    End Property

    ''' <summary>
    ''' Gets the directory for the 'VelroTo\**ProductName**' data common to all users
    ''' </summary>
    ''' <remarks>
    ''' As of Vista "C:\ProgramData\VelroTo\**ProductName**\"
    ''' As of XP "C:\Documents and Settings\All Users\Data\VelroTo\**ProductName**\"
    ''' </remarks>
    Public Shared ReadOnly Property CommonApplicationData() As String
        Get
            Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), _
                 "VelroTo\" & ProductName)

            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If
            Return path
        End Get
    End Property

    ''' <summary>
    ''' Gets the directory for the 'VelroTo\**ProductName**' data local to the user profile and machine
    ''' </summary>
    ''' <remarks>
    ''' As of Vista "C:\Users\*UserName*\AppData\Local\VelroTo\**ProductName**\"
    ''' As of XP "C:\Documents and Settings\*UserName*\Local Settings\Data\VelroTo\**ProductName**\"
    ''' </remarks>
    Public Shared ReadOnly Property LocalApplicationData() As String
        Get
            Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                 "VelroTo\" & ProductName)

            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If
            Return path
        End Get
    End Property

    ''' <summary>
    ''' Gets the directory for the 'VelroTo\**ProductName**' data roaming with the user profile
    ''' </summary>
    ''' <remarks>
    ''' As of Vista "C:\Users\*UserName*\AppData\Roaming\VelroTo\**ProductName**\"
    ''' As of XP "C:\Documents and Settings\*UserName*\Application Data\VelroTo\**ProductName**\"
    ''' </remarks>
    Public Shared ReadOnly Property RoamingApplicationData() As String
        Get
            Dim path As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), _
                 "VelroTo\" & ProductName)

            If Not IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If
            Return path
        End Get
    End Property

    Private Sub New()
        ' only static members
    End Sub
End Class
