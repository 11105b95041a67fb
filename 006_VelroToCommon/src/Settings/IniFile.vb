Imports System.Threading

Namespace Settings

    ''' <summary>
    ''' Reads and writes key=value lines in INI files with managed file I/O. Every write goes
    ''' through one lock, and the async saves are queued for a background thread started by the
    ''' shared constructor.
    ''' </summary>
    Public NotInheritable Class IniFile
        ''' <summary>
        ''' Managed stand-in for kernel32's GetPrivateProfileString: copies the key's value, or the
        ''' default when the file, section or key is missing, cut to nSize - 1 characters.
        ''' </summary>
        Private Shared Function GetPrivateProfileString( _
            ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpDefault As String, _
            ByRef lpReturnedString As String, _
            ByVal nSize As Integer, _
            ByVal lpFileName As String) As Integer
            ' When the file does not exist, the default is returned unchanged and the file is
            ' never opened.
            Dim value As String = lpDefault
            If IO.File.Exists(lpFileName) Then
                value = GetIniSettingW(lpFileName, lpApplicationName, lpKeyName, lpDefault)
            End If
            ' Example: with nSize 254 from GetIniSetting, a 300-character value is cut to 253
            ' characters and 253 is returned.
            If value.Length > nSize - 1 Then value = value.Substring(0, nSize - 1)
            lpReturnedString = value
            Return value.Length
        End Function

        ''' <summary>
        ''' Managed stand-in for kernel32's WritePrivateProfileString: replaces the key's line in its
        ''' section, or adds the key (and the section) when missing. Returns non-zero on success.
        ''' </summary>
        Private Shared Function WritePrivateProfileString( _
            ByVal lpApplicationName As String, _
            ByVal lpKeyName As String, _
            ByVal lpstring As String, _
            ByVal lpFileName As String) As Integer
            Try
                ' One write at a time, as the Windows function does it.
                SyncLock writeLock
                    ' The whole file is read into memory, edited as a line list and written back
                    ' in full, so comments and other sections survive but are rewritten.
                    Dim lines As New List(Of String)
                    If IO.File.Exists(lpFileName) Then lines.AddRange(IO.File.ReadAllLines(lpFileName))
                    Dim entry As String = lpKeyName & "=" & lpstring
                    ' Section headers match ignoring letter case and surrounding spaces. With no
                    ' match, the header and entry are appended at the end of the file.
                    Dim sectionStart As Integer = lines.FindIndex(Function(l) String.Equals(l.Trim(), "[" & lpApplicationName & "]", StringComparison.OrdinalIgnoreCase))
                    If sectionStart < 0 Then
                        lines.Add("[" & lpApplicationName & "]")
                        lines.Add(entry)
                    Else
                        ' insertAt follows the last non-blank line of the section, so a new key
                        ' lands after the section's content and before any blank lines ahead of
                        ' the next header. Example: lines "[A]", "x=1", "", "[B]" give insertAt 2,
                        ' which puts the key before the blank line.
                        Dim insertAt As Integer = sectionStart + 1
                        For i As Integer = sectionStart + 1 To lines.Count - 1
                            Dim line As String = lines(i).Trim()
                            If line.StartsWith("[") Then Exit For
                            If line.Length > 0 Then insertAt = i + 1
                            ' An existing key, matched ignoring case and the spaces around its
                            ' name, has its whole line replaced by key=value. Clearing entry marks
                            ' that nothing is left to insert.
                            If line.IndexOf("=") > -1 AndAlso String.Equals(line.Substring(0, line.IndexOf("=")).Trim(), lpKeyName, StringComparison.OrdinalIgnoreCase) Then
                                lines(i) = entry
                                entry = Nothing
                                Exit For
                            End If
                        Next
                        If entry IsNot Nothing Then lines.Insert(insertAt, entry)
                    End If
                    ' For a missing file this creates it; any I/O failure is caught below and
                    ' reported as 0.
                    IO.File.WriteAllLines(lpFileName, lines)
                End SyncLock
                Return 1
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' syncRoot guards only the queue. writeLock guards every file rewrite, for all files at
        ''' once, whether it comes from SaveIniSetting or from the background writer.
        ''' </summary>
        Private Shared syncRoot As New Object
        Private Shared writeLock As New Object

        Private Shared ini As New Queue(Of IniEntry)
        ''' <summary>
        ''' The event starts unsignaled. Each async save sets it, so the writer wakes at once
        ''' instead of waiting out its ten-second timeout.
        ''' </summary>
        Private Shared waitEvent As New AutoResetEvent(False)

        Shared Sub New()
            ' Starts the writer that drains the SaveIniSettingAsync queue
            Dim writer As New Thread(AddressOf ini_poll_async)
            ' As a background thread, the writer does not keep the process running.
            writer.IsBackground = True
            writer.Start()
        End Sub

        Private Class IniEntry
            Friend Section, Key, Value, IniFile As String

            Public Sub New(ByVal pIniFile As String, ByVal pSection As String, ByVal pKey As String, ByVal pValue As String)
                Me.IniFile = pIniFile
                Me.Section = pSection
                Me.Key = pKey
                Me.Value = pValue
            End Sub
        End Class


        Public Shared Function GetIniSetting(ByVal pIniFile As String, _
                                          ByVal pSection As String, _
                                          ByVal pKey As String, _
                                          ByVal pDefault As Integer) As Integer
            ' Val reads the leading number of the text, so "12abc" gives 12. A present value with
            ' no leading number, such as "abc", gives 0 rather than the default.
            Return CInt(Val(GetIniSetting(pIniFile, pSection, pKey, CStr(pDefault))))
        End Function

        Public Shared Function GetIniSetting(ByVal pIniFile As String, _
                                          ByVal pSection As String, _
                                          ByVal pKey As String, _
                                          ByVal pDefault As Single) As Single
            Dim value As Single
            ' A key that is present but empty or no number gives the default.
            If Single.TryParse(GetIniSetting(pIniFile, pSection, pKey, pDefault.ToString(Globalization.CultureInfo.InvariantCulture)), Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.NumberFormatInfo.InvariantInfo, value) Then Return value
            Return pDefault
        End Function

        Public Shared Function GetIniSetting(ByVal pIniFile As String, _
                                          ByVal pSection As String, _
                                          ByVal pKey As String, _
                                          Optional ByVal pDefault As String = "") As String
            Dim RetVal As String
            Dim Temp As String
            Dim lCount As Integer
            ' The 254-character buffer sets the length cap, so at most 253 characters come back.
            Temp = New String(" "c, 254)

            lCount = GetPrivateProfileString(pSection, pKey, pDefault, Temp, Len(Temp), pIniFile)

            ' A zero count means an empty string, whether it was the value or the default that was
            ' empty.
            If lCount = 0 Then
                RetVal = ""
            Else
                RetVal = Left(Temp, lCount)
            End If
            Return RetVal
        End Function

        Public Shared Function GetIniSettingW(ByVal pIniFile As String, _
                                        ByVal pSection As String, _
                                        ByVal pKey As String, _
                                        Optional ByVal pDefault As String = "") As String
            Dim result As String
            ' The file is opened for reading only, and a missing file throws here. Callers must
            ' check that it exists first, as GetPrivateProfileString does.
            Using fs As New IO.FileStream(pIniFile, IO.FileMode.Open, IO.FileAccess.Read)
                result = GetIniSettingW(fs, pSection, pKey, pDefault)
            End Using
            Return result
        End Function

        Public Shared Function GetIniSettingW(ByVal stream As IO.Stream, _
                                        ByVal pSection As String, _
                                        ByVal pKey As String, _
                                        Optional ByVal pDefault As String = "") As String
            ' The reader is not disposed here, which leaves the stream to its owner. Lines are
            ' decoded as UTF-8.
            Dim sr As New IO.StreamReader(stream, System.Text.Encoding.UTF8)
            Dim sectionFound As Boolean
            ' Section and key are upper-cased once, so every comparison below ignores letter case.
            pSection = pSection.ToUpper
            pKey = pKey.ToUpper
            ' Peek returns -1 at the end of the stream, which ends the scan.
            Do While sr.Peek() > 0
                Dim Line As String = sr.ReadLine().Trim()
                If Line.Length = 0 Then
                    Continue Do
                End If

                If sectionFound Then
                    ' Reaching the next header means the key is not in the section, so the search
                    ' stops and the default is returned.
                    If Line.Substring(0, 1) = "[" Then
                        Exit Do
                    End If
                    If Line.IndexOf("=") > -1 Then
                        Dim Name As String = Line.Substring(0, Line.IndexOf("=")).Trim()
                        If Name.ToUpper() = pKey Then
                            ' The first matching key wins. Its value is everything after the first
                            ' equals sign, trimmed, so "a = b=c" gives "b=c".
                            Return Line.Substring(Line.IndexOf("=") + 1).Trim()
                        End If
                    End If
                Else
                    ' Lines are trimmed before the compare, so indented headers also match.
                    If Line.ToUpper() = "[" & pSection & "]" Then
                        sectionFound = True
                    End If
                End If
            Loop
            Return pDefault
        End Function

        Public Shared Function SaveIniSetting(ByVal pIniFile As String, _
                                            ByVal pSection As String, _
                                            ByVal pKey As String, _
                                            ByVal pValue As String) As Boolean
            ' CBool turns the 1 or 0 from WritePrivateProfileString into True or False.
            Return CBool(WritePrivateProfileString(pSection, pKey, pValue, pIniFile))
        End Function

        Public Shared Function SaveIniSetting(ByVal pIniFile As String, _
                                    ByVal pSection As String, _
                                    ByVal pKey As String, _
                                    ByVal pValue As Single) As Boolean
            ' Invariant formatting matches the invariant parsing in GetIniSetting for Single, so a
            ' saved value reads back the same under any culture.
            Dim value As String = pValue.ToString(Globalization.CultureInfo.InvariantCulture)
            Return CBool(WritePrivateProfileString(pSection, pKey, value, pIniFile))
        End Function

        Public Shared Function SaveIniSettingAsync(ByVal pIniFile As String, _
                                            ByVal pSection As String, _
                                            ByVal pKey As String, _
                                            ByVal pValue As String) As Boolean
            ' Returns True as soon as the entry is queued. The write happens later on the writer
            ' thread, and its outcome is not reported.
            If ini IsNot Nothing Then
                SyncLock syncRoot
                    ini.Enqueue(New IniEntry(pIniFile, pSection, pKey, pValue))
                End SyncLock
                ' Set is called outside the queue lock; the writer takes that lock only to
                ' dequeue.
                waitEvent.Set()
                Return True
            End If
        End Function

        Public Shared Function SaveIniSettingAsync(ByVal pIniFile As String, _
                                    ByVal pSection As String, _
                                    ByVal pKey As String, _
                                    ByVal pValue As Single) As Boolean
            If ini IsNot Nothing Then
                SyncLock syncRoot
                    ini.Enqueue(New IniEntry(pIniFile, pSection, pKey, pValue.ToString(Globalization.CultureInfo.InvariantCulture)))
                End SyncLock
                waitEvent.Set()
                Return True
            End If
        End Function

        ''' <summary>
        ''' One thread drains the queue from the front, so entries are written in the order they
        ''' were queued.
        ''' </summary>
        Private Shared Sub ini_poll_async()
            Try
                Do
                    Dim signaled As Boolean
                    Try
                        Do
                            Dim entry As IniEntry
                            SyncLock syncRoot
                                ' The lock covers only the count check and the dequeue, so callers
                                ' can queue new entries while a file is being rewritten.
                                If ini.Count = 0 Then Exit Do
                                entry = ini.Dequeue
                            End SyncLock
                            If entry IsNot Nothing Then
                                With entry
                                    WritePrivateProfileString(.Section, .Key, .Value, .IniFile)
                                End With
                            End If
                        Loop
                    Catch
                    End Try
                    ' The writer wakes on a new entry or after ten seconds, whichever comes first.
                    ' A Set that arrives while the queue is draining leaves the event signaled, so
                    ' the next wait returns at once and no entry waits for the timeout.
                    signaled = waitEvent.WaitOne(10000, False)
                Loop
            Catch
            End Try
        End Sub

        Public Shared Function GetIniSettingRGB(ByVal pIniFile As String, _
                                          ByVal pSection As String, _
                                          ByVal pKey As String) As System.Drawing.Color
            Dim Result As String
            Dim Temp() As String

            Result = GetIniSetting(pIniFile, pSection, pKey, "")
            If Result = "" Then
                Return System.Drawing.Color.Empty
            Else
                ' Expects "red,green,blue"; for example, "255,128,0" gives a fully opaque color
                ' with red 255, green 128 and blue 0. A missing or empty value gives Color.Empty.
                Temp = Split(Result, ",", 3)
                Return System.Drawing.Color.FromArgb(CInt(Temp(0)), CInt(Temp(1)), CInt(Temp(2)))
            End If
        End Function
    End Class

End Namespace
