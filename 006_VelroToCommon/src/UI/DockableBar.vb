Imports System.Runtime.InteropServices

Namespace UI

    ''' <summary>
    ''' Represents unmanaged winapi to provide the ability for application form to become docked.
    ''' </summary>
    Public Class DockableBar

        '--- Constants.

        Public Enum ABMsg As Int32
            ABM_NEW = &H0
            ABM_REMOVE = &H1
            ABM_QUERYPOS = &H2
            ABM_SETPOS = &H3
            ABM_GETSTATE = &H4
            ABM_GETTASKBARPOS = &H5
            ABM_ACTIVATE = &H6
            ABM_GETAUTOHIDEBAR = &H7
            ABM_SETAUTOHIDEBAR = &H8
            ABM_WINDOWPOSCHANGED = &H9
            ABM_SETSTATE = &HA
        End Enum

        Public Enum ABNotify As Int32
            ABN_STATECHANGE = &H0
            ABN_POSCHANGED = &H1
            ABN_FULLSCREENAPP = &H2
            ABN_WINDOWARRANGE = &H3
        End Enum

        Public Enum ABEdge As Int32
            ABE_LEFT = 0
            ABE_TOP = 1
            ABE_RIGHT = 2
            ABE_BOTTOM = 3
            ''' <summary>
            ''' 4 and 5 lie outside the shell's edge numbers. This class uses them for no edge and
            ''' for floating.
            ''' </summary>
            ABE_UNKNOWN = 4 ' This value was added by me.
            ABE_FLOAT = 5   ' This value was added by me.
        End Enum

        <Flags()> _
        Public Enum ABFlags As Int32
            ABF_ALLOWLEFT = &H1
            ABF_ALLOWRIGHT = &H2
            ABF_ALLOWTOP = &H4
            ABF_ALLOWBOTTOM = &H8
            ''' <summary>
            ''' This flag is read only by ABFromPtHelper.
            ''' </summary>
            ABF_ALLOWFLOAT = &H10   ' This value was added by me.
        End Enum

        Private Const MSG_UNHANDLED As Int32 = -1

        Private Const HWND_NOTOPMOST As Short = -2
        Private Const HWND_TOPMOST As Short = -1
        Private Const HWND_BOTTOM As Short = 1

        Private Const GWL_STYLE As Short = -16
        Private Const GWL_EXSTYLE As Short = -20

        Private Const WS_CAPTION As Int32 = &HC00000
        Private Const WS_SYSMENU As Int32 = &H80000
        Private Const WS_EX_APPWINDOW As Int32 = &H40000

        Private Const WMSZ_LEFT As Short = 1
        Private Const WMSZ_RIGHT As Short = 2
        Private Const WMSZ_TOP As Short = 3
        Private Const WMSZ_TOPLEFT As Short = 4
        Private Const WMSZ_TOPRIGHT As Short = 5
        Private Const WMSZ_BOTTOM As Short = 6
        Private Const WMSZ_BOTTOMLEFT As Short = 7
        Private Const WMSZ_BOTTOMRIGHT As Short = 8

        Private Const SWP_NOSIZE As Short = &H1
        Private Const SWP_NOMOVE As Short = &H2
        Private Const SWP_NOZORDER As Short = &H4
        Private Const SWP_NOACTIVATE As Short = &H10
        Private Const SWP_FRAMECHANGED As Short = &H20

        Private Const SW_HIDE As Short = 0
        Private Const SW_SHOW As Short = 5

        Private Const SPI_GETDRAGFULLWINDOWS As Short = 38
        Private Const SPI_GETWORKAREA As Short = 48

        Public Const WM_ACTIVATE As Short = &H6
        Public Const WM_GETMINMAXINFO As Short = &H24
        Public Const WM_ENTERSIZEMOVE As Short = &H231
        Public Const WM_EXITSIZEMOVE As Short = &H232
        Public Const WM_MOVING As Short = &H216
        Public Const WM_NCHITTEST As Short = &H84
        Public Const WM_NCMOUSEMOVE As Short = &HA0
        Public Const WM_SIZING As Short = &H214
        Public Const WM_TIMER As Short = &H113
        Public Const WM_WINDOWPOSCHANGED As Short = &H47
        Public Const WM_WINDOWPOSCHANGING As Short = &H46

        Private Const SM_CXSCREEN As Short = 0
        Private Const SM_CYSCREEN As Short = 1
        Private Const SM_CXVSCROLL As Short = 2
        Private Const SM_CYHSCROLL As Short = 3
        Private Const SM_CXBORDER As Short = 5
        Private Const SM_CYBORDER As Short = 6
        Private Const SM_SWAPBUTTON As Short = 23
        Private Const SM_CXDOUBLECLK As Short = 36
        Private Const SM_CYDOUBLECLK As Short = 37

        '--- Types.

        <System.Runtime.InteropServices.StructLayout(LayoutKind.Sequential)> _
        Public Structure APPBARDATA
            Dim cbSize As Int32
            Dim hwnd As IntPtr
            Dim uCallbackMessage As Int32
            Dim uEdge As Int32
            Dim rc As RECT
            Dim lParam As IntPtr
        End Structure

        <System.Runtime.InteropServices.StructLayout(LayoutKind.Sequential)> _
        Public Structure RECT
            Dim Left As Int32
            Dim Top As Int32
            Dim Right As Int32
            Dim Bottom As Int32

            ''' <summary>
            ''' Right and Bottom are exclusive, as in Rectangle.
            ''' </summary>
            Sub Copy(ByVal source As Rectangle)
                Left = source.Left
                Top = source.Top
                Right = source.Right
                Bottom = source.Bottom
            End Sub
        End Structure

        <System.Runtime.InteropServices.StructLayout(LayoutKind.Sequential)> _
        Private Structure MINMAXINFO
            ''' <summary>
            ''' System.Drawing.Point is two Int32 values, matching the Win32 POINT layout.
            ''' </summary>
            Dim ptReserved As Point
            Dim ptMaxSize As Point
            Dim ptMaxPosition As Point
            Dim ptMinTrackSize As Point
            Dim ptMaxTrackSize As Point
        End Structure

        <System.Runtime.InteropServices.StructLayout(LayoutKind.Sequential)> _
        Public Structure POINTS
            Dim x As Int16
            Dim y As Int16
        End Structure

        '--- Attributes.

        Private m_bRegistered As Boolean
        Private m_uMsg As Int32
        Private m_abFlags As ABFlags

        Private m_abEdge As ABEdge
        ''' <summary>
        ''' The edge chosen while a move or size is in progress. Set to ABE_UNKNOWN when it ends.
        ''' </summary>
        Private m_abEdgeProposed As ABEdge
        Private m_nVerticalDockSize As Int32
        Private m_nHorizontalDockSize As Int32
        Private m_nStepX As Int32
        Private m_nStepY As Int32
        Private m_szMinimum As Point
        Private m_szMinProposed As Point
        Private m_szMaximum As Point
        Private m_szMaxProposed As Point

        ''' <summary>
        ''' Last floating bounds, restored whenever the bar turns floating.
        ''' </summary>
        Private m_rcEndWindow As RECT
        Private m_bTopMost As Boolean
        Private m_bRollUnroll As Boolean
        Private m_bAnimate As Boolean
        Private m_nAnimationDuration As Int32
        ''' <summary>
        ''' True while a full-screen application is open.
        ''' </summary>
        Private m_bIsHidden As Boolean
        Private m_bShown As Boolean

        '--- Properties.

#Region " Properties "

        ''' <summary>
        ''' Gets or sets the dock size for specified dimension when form is docked on horizontal plane.
        ''' </summary>
        ''' <value>The new width.</value>
        ''' <returns>The current width.</returns>
        Public Property MaximumDock() As Point
            Get
                Return m_szMaxProposed
            End Get
            Set(ByVal Value As Point)
                m_szMaxProposed = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the dock size for specified dimension when form is docked on vertical plane.
        ''' </summary>
        ''' <value>The new height.</value>
        ''' <returns>The current height.</returns>
        Public Property MinimumDock() As Point
            Get
                Return m_szMinProposed
            End Get
            Set(ByVal Value As Point)
                m_szMinProposed = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the dock size for specified dimension when form is docked on horizontal plane.
        ''' </summary>
        ''' <value>The new width.</value>
        ''' <returns>The current width.</returns>
        Public Property VerticalDockSize() As Int32
            Get
                Return m_nVerticalDockSize
            End Get
            Set(ByVal Value As Int32)
                m_nVerticalDockSize = Value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the dock size for specified dimension when form is docked on vertical plane.
        ''' </summary>
        ''' <value>The new height.</value>
        ''' <returns>The current height.</returns>
        Public Property HorizontalDockSize() As Int32
            Get
                Return m_nHorizontalDockSize
            End Get
            Set(ByVal Value As Int32)
                m_nHorizontalDockSize = Value
            End Set
        End Property

#End Region

        '--- Methods.

#Region " Methods "

        ''' <summary>
        ''' Creates a new application desktop toolbar (hereinafter referred to as an appbar) 
        ''' and establish as "Float" position.
        ''' An appbar is a special window that is similar to a Windows taskbar. 
        ''' When an appbar is docked, the system treats a portion of the screen as a reserved area 
        ''' and does not allow other windows in the same screen area.
        ''' Before it uses other functions that are specific to appbars, each appbar 
        ''' must first call the SHAppBarMessage method 
        ''' with the ABMsg.ABM_NEW message to register itself with the system.
        ''' </summary>
        ''' <remarks>
        ''' An application must call the UnregisterBar method when it is about to exit. 
        ''' It is also recommended that the application call the UnregisterBar method 
        ''' to unregister the appbar and reset the reserved screen area each time 
        ''' the application's taskbar position is set, 
        ''' or any system settings are changed that might affect the taskbar, such as 
        ''' its size or auto-hide setting.
        ''' </remarks>
        Public Sub RegisterBar()
            If Not m_bRegistered Then
                ' RegisterWindowMessage returns the same number for the same string to every
                ' caller in the session.
                m_uMsg = RegisterWindowMessage("AppBarMessage")

                ' Register bar with the system.
                Dim uData As UInt32 = ABSendMessage(ABMsg.ABM_NEW)

                ' Set this before UpdateBar, because the Edge setter talks to the shell only when
                ' registered.
                m_bRegistered = True

                ' Update docking-state.
                UpdateBar()
            End If
        End Sub

        ''' <summary>
        ''' Uninitilize windows appbar and close registration with system.
        ''' </summary>
        ''' <remarks>
        ''' An appbar must call the SHAppBarMessage method with this message 
        ''' for each appbar message it sent with ABM_NEW. 
        ''' For example, if three appbar messages were sent with ABM_NEW 
        ''' during an application's lifetime, the application must call SHAppBarMessage,
        ''' specifying ABM_REMOVE three times before exiting.
        ''' </remarks>
        Public Sub UnregisterBar()
            If m_bRegistered Then
                Dim abd As APPBARDATA

                abd = New APPBARDATA()
                abd.cbSize = Marshal.SizeOf(abd)
                abd.hwnd = Me.Handle

                ' ABM_REMOVE - Unregister bar and "docking state" will be "free floating mode".
                ' Reset the reserved screen area.
                SHAppBarMessage(ABMsg.ABM_REMOVE, abd)

                m_bRegistered = False
            End If
        End Sub

        ''' <summary>
        ''' Sends an appbar message to the system.
        ''' </summary>
        ''' <param name="abMessage">"Appbar" message from list of possible values.</param>
        Private Function ABSendMessage(ByVal abMessage As ABMsg) As UInt32
            Dim rc As RECT

            Return ABSendMessage(abMessage, ABEdge.ABE_LEFT, 0, False, rc)
        End Function

        ''' <summary>
        ''' Sends an appbar hidden message to the system.
        ''' </summary>
        ''' <param name="dockEdge">Docking cicumstance.</param>
        Private Function ABGetAutoHideBar(ByVal dockEdge As ABEdge) As UInteger
            Dim rc As RECT

            Return ABSendMessage(ABMsg.ABM_GETAUTOHIDEBAR, dockEdge, 0, False, rc)
        End Function

        ''' <summary>
        ''' Sends an appbar hidden message to the system.
        ''' </summary>
        ''' <param name="dockEdge">Docking cicumstance.</param>
        ''' <param name="registerBar"></param>
        Private Function ABSetAutoHideBar(ByVal dockEdge As ABEdge, ByVal registerBar As Boolean) As UInteger
            Dim rc As RECT

            Return ABSendMessage(ABMsg.ABM_SETAUTOHIDEBAR, dockEdge, IIf(registerBar, 1, 0), False, rc)
        End Function

        ''' <summary>
        ''' Sends an appbar message to the system that includes a pointer to an RECT structure in the lParam parameter.
        ''' </summary>
        ''' <param name="rc">The identifier of the edge of the screen against which an appbar is docked. 
        ''' This member can be one of the following values. 
        ''' They correspond to the edge with the same name 
        ''' (ABE_LEFT, ABE_TOP, ABE_RIGHT, and ABE_BOTTOM).</param>
        Private Function ABSendMessage(ByVal abMessage As ABMsg, _
                                       ByVal dockEdge As ABEdge, _
                                       ByVal lParam As Int32, _
                                       ByRef rc As RECT) As UInt32
            Return ABSendMessage(abMessage, dockEdge, lParam, True, rc)
        End Function

        ''' <summary>
        ''' Sends an appbar message through SHAppBarMessage; the RECT goes in and comes back only
        ''' when useRect is set.
        ''' </summary>
        Private Function ABSendMessage(ByVal abMessage As ABMsg, _
                                       ByVal dockEdge As ABEdge, _
                                       ByVal lParam As Int32, _
                                       ByVal useRect As Boolean, _
                                       ByRef rc As RECT) As UInt32
            Dim abd As New APPBARDATA()
            abd.cbSize = Marshal.SizeOf(abd)
            abd.hwnd = Me.Handle
            abd.uCallbackMessage = m_uMsg
            abd.uEdge = dockEdge
            abd.lParam = New IntPtr(lParam)
            If useRect Then abd.rc = rc
            Dim result As UInt32 = SHAppBarMessage(abMessage, abd)
            If useRect Then rc = abd.rc
            Return result
        End Function

        ''' <summary>
        ''' Records whether a full-screen application is open and updates the bar.
        ''' </summary>
        ''' <param name="bOpen">
        ''' True if a full-screen application is open.
        ''' </param>
        Friend Sub ABAutoHide(ByVal bOpen As Boolean)
            ' Reapplying the edge lets the z-order choice see the new full-screen state.
            m_bIsHidden = bOpen
            UpdateBar()
        End Sub

        Friend Sub ABFullWindowDragOperation(ByVal bBeginning As Boolean)
        End Sub

        ''' <summary>
        ''' Updates location and size.
        ''' </summary>
        Public Sub UpdateBar()
            ' Assigning the edge to itself runs the setter again, which reapplies position, size,
            ' z-order and styles.
            Edge = Edge
        End Sub

        ''' <summary>
        ''' Gets or sets current dock style and dock size.
        ''' </summary>
        ''' <value>The new dock style and dock size.</value>
        ''' <returns>The current dock style and dock size.</returns>
        Public Property Edge() As ABEdge
            Get
                ' While a move or size is in progress, the edge proposed by the pointer wins over
                ' the committed one.
                If Not m_abEdgeProposed = ABEdge.ABE_UNKNOWN Then _
                    Return m_abEdgeProposed
                Return m_abEdge
            End Get
            Set(ByVal Value As ABEdge)
                ' ABM_QUERYPOS or ABM_SETPOS
                If m_bRegistered Then
                    Dim edgePrevious As ABEdge
                    ' The shell keeps one auto-hide bar per edge. Any auto-hide registration this
                    ' window holds on another edge is released first.
                    edgePrevious = GetHiddenEdge()
                    If Not edgePrevious = ABEdge.ABE_UNKNOWN Then
                        ' ABM_SETAUTOHIDEBAR - Unregister "hidden" state (previous).
                        ABSetAutoHideBar(edgePrevious, False)
                    End If

                    ' Stored before the Select, so Me.Edge below returns this value unless a
                    ' proposed edge is pending.
                    m_abEdge = Value
                    Select Case Value
                        Case ABEdge.ABE_UNKNOWN
                            ABSendMessage(ABMsg.ABM_REMOVE)
                            ABSendMessage(ABMsg.ABM_NEW)
                        Case ABEdge.ABE_FLOAT
                            Dim rcPos As RECT

                            rcPos.Left = 0
                            rcPos.Top = 0
                            rcPos.Right = 0
                            rcPos.Bottom = 0

                            ' ABM_SETPOS - Free floating mode.
                            ABSendMessage(ABMsg.ABM_SETPOS, Value, 0, rcPos)

                            ' Restore the last floating bounds.
                            Me.Left = Me.m_rcEndWindow.Left
                            Me.Top = Me.m_rcEndWindow.Top
                            Me.Width = Me.m_rcEndWindow.Right - Me.m_rcEndWindow.Left
                            Me.Height = Me.m_rcEndWindow.Bottom - Me.m_rcEndWindow.Top
                        Case Else
                            ' A zero result means the shell refused the auto-hide registration, so
                            ' this bar stops rolling.
                            If m_bRollUnroll AndAlso ABSetAutoHideBar(Me.Edge, True) = 0 Then
                                m_bRollUnroll = False
                                MessageBox.Show("There is already an auto hidden window on this edge." & vbCrLf & _
                                                "Only one auto hidden window is allowed on each edge.", _
                                                Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                            End If

                            Dim rcEnd As RECT

                            ' For some reason, docking window take another size.
                            ABGetSizeAndPosition(Me.Edge, rcEnd)

                            ' A rolling bar reserves no screen space and lies over other windows.
                            ' A fixed bar reserves rcEnd.
                            If m_bRollUnroll Then
                                Dim rcPos As RECT

                                rcPos.Left = 0
                                rcPos.Top = 0
                                rcPos.Right = 0
                                rcPos.Bottom = 0

                                ' If roll under receptor only with defined width, you must resize this window.
                                ' ABM_SETPOS - Free floating mode.
                                ABSendMessage(ABMsg.ABM_SETPOS, ABEdge.ABE_LEFT, 0, rcPos)
                            Else
                                ABSendMessage(ABMsg.ABM_SETPOS, Value, 0, rcEnd)
                            End If

                            ' Moves rcEnd on or off screen according to m_bShown. Unless the bar
                            ' is docked with roll enabled, rcEnd is left unchanged.
                            ABResizeBar(m_bShown, rcEnd)

                            ABSetEndWindow(rcEnd)
                    End Select

                    ' Not topmost by default. Topmost when requested, but pushed to the bottom
                    ' while a full-screen application is open.
                    Dim hwndTemp As Int32 = HWND_NOTOPMOST
                    If m_bTopMost Then
                        hwndTemp = HWND_TOPMOST
                        If m_bIsHidden Then
                            hwndTemp = HWND_BOTTOM
                        End If
                    End If

                    ' Any exception here is ignored, so the rest of the update still runs.
                    Try
                        SetWindowPos(Me.Handle, hwndTemp, 0, 0, 0, 0, _
                                 SWP_NOMOVE Or SWP_NOSIZE Or SWP_NOACTIVATE)
                    Catch objE As Exception
                    End Try

                    ABSendMessage(ABMsg.ABM_ACTIVATE)

                    ' Set style based on docking status.
                    ABSetStyle(False, Value)

                    ' Show or hide the bar on the taskbar.
                    If Me.ShowInTaskbar Then
                        ' The helper hides and shows the window around the change so the taskbar
                        ' button follows ShowInTaskbar.
                        SetWindowLong(Me.Handle, GWL_EXSTYLE, _
                                  0, WS_EX_APPWINDOW, 0, True)
                    Else
                        SetWindowLong(Me.Handle, GWL_EXSTYLE, _
                                    WS_EX_APPWINDOW, 0, 0, True)
                    End If

                Else
                    ' Before registration the edge is only stored. RegisterBar applies it through
                    ' UpdateBar.
                    m_abEdge = Value
                End If
            End Set
        End Property

        '--- Access to the Win32 WndProc() callback.

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' MSG_UNHANDLED marks a message no handler answered. Cases that set Result skip the
            ' base WndProc. WM_MOVING, WM_NCMOUSEMOVE and WM_TIMER leave it as it is, so the base
            ' handler still runs for them.
            m.Result = New IntPtr(MSG_UNHANDLED)

            Select Case m.Msg
                ' m_uMsg is the message number registered in RegisterBar, checked before the fixed
                ' WM_ numbers.
                Case m_uMsg
                    m.Result = New IntPtr(DockableBar_WM_ACTIVATEAPP(m.WParam, m.LParam))
                ' Proposes an edge from the pointer and rewrites the moving rectangle before the
                ' base handler sees it.
                Case WM_MOVING
                    AppBarWinIniChange(m.LParam)
                ' Records the current edge as proposed at the start of a move or size.
                Case WM_ENTERSIZEMOVE
                    m.Result = New IntPtr(DockableBar_WM_DISPLAYCHANGE())
                ' Commits the proposed edge when the move or size ends.
                Case WM_EXITSIZEMOVE
                    m.Result = New IntPtr(DockableBar_WM_WINDOWPOSCHANGED())
                Case WM_GETMINMAXINFO
                    m.Result = New IntPtr(DockableBar_WM_GETMINMAXINFO(m.LParam))
                Case WM_NCMOUSEMOVE
                    DockableBar_WM_NCHITTEST()
                Case WM_SIZING
                    m.Result = New IntPtr(AppBarCallBack(m.WParam, m.LParam))
                Case WM_TIMER
                    DockableBar_WM_EXITSIZEMOVE()
            End Select

            If m.Result.ToInt32 = MSG_UNHANDLED Then
                m.Result = IntPtr.Zero
                MyBase.WndProc(m)
            End If
        End Sub

        '-- Rolls the bar back in when the pointer has left it.

        Friend Sub DockableBar_WM_EXITSIZEMOVE()
            Dim rc As RECT
            Dim pt As POINTS

            ' The bar rolls in only when it is not the active window and the pointer is outside
            ' it.
            If GetActiveWindow() <> Me.Handle.ToInt32() Then
                pt = GetPointerPos()
                GetWindowRect(Me.Handle, rc)

                ' InflateRect grows each side by the amount given. This margin stops the bar from
                ' rolling in when the pointer is just outside it.
                InflateRect(rc, 2 * GetSystemMetrics(SM_CXDOUBLECLK), _
                            2 * GetSystemMetrics(SM_CYDOUBLECLK))

                If Not PtInRect(rc, pt) Then
                    ABSetFloatEdge(False)
                End If
            End If
        End Sub

        ' Rolls out the window when the mouse moves over it.
        Friend Sub DockableBar_WM_NCHITTEST()
            ABSetFloatEdge(True)
        End Sub

        ''' <summary>
        ''' m_bShown stays True whenever the bar cannot roll. Later layouts then show it fully.
        ''' </summary>
        Private Sub ABSetFloatEdge(ByVal bShow As Boolean)
            Dim rc As RECT
            GetWindowRect(Me.Handle, rc)

            m_bShown = True
            If ABResizeBar(bShow, rc) Then
                m_bShown = bShow
                ABSetEndWindow(rc)
            End If
        End Sub

        '-- Processes the WM_SIZING message

        Friend Function AppBarCallBack(ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Int32
            Dim cxEnd As Int32
            Dim cyEnd As Int32

            Dim rc As New RECT()
            Dim rcWindow As RECT

            ' Receives the RECT of the current window position we are adjusting, and fills
            ' in the data according to the current docked state. This is left
            ' justified.

            RtlMoveMemory(rc, lParam, Len(rc))

            rcWindow.Left = 0
            rcWindow.Top = 0

            Select Case Me.Edge
                Case ABEdge.ABE_FLOAT
                    rcWindow.Right = Me.m_szMinimum.X
                    rcWindow.Bottom = Me.m_szMinimum.Y
                Case Else
                    rcWindow.Right = Me.m_szMinProposed.X
                    rcWindow.Bottom = Me.m_szMinProposed.Y
            End Select

            If m_nStepX <> 0 Then
                cxEnd = ((rc.Right - rc.Left - (rcWindow.Right - rcWindow.Left) + m_nStepX \ 2 _
                          ) \ m_nStepX) * m_nStepX + (rcWindow.Right - rcWindow.Left)
            Else
                cxEnd = rc.Right - rc.Left
            End If

            If m_nStepY <> 0 Then
                cyEnd = ((rc.Bottom - rc.Top - (rcWindow.Bottom - rcWindow.Top) + m_nStepY \ 2 _
                         ) \ m_nStepY) * m_nStepY + (rcWindow.Bottom - rcWindow.Top)
            Else
                cyEnd = rc.Bottom - rc.Top
            End If

            ' Move only the edge the user is dragging, so the opposite edge stays where it is.
            Select Case wParam.ToInt32
                Case WMSZ_LEFT
                    rc.Left = rc.Right - cxEnd
                Case WMSZ_TOP
                    rc.Top = rc.Bottom - cyEnd
                Case WMSZ_RIGHT
                    rc.Right = rc.Left + cxEnd
                Case WMSZ_BOTTOM
                    rc.Bottom = rc.Top + cyEnd
                Case WMSZ_BOTTOMLEFT
                    rc.Bottom = rc.Top + cyEnd
                    rc.Left = rc.Right - cxEnd
                Case WMSZ_BOTTOMRIGHT
                    rc.Bottom = rc.Top + cyEnd
                    rc.Right = rc.Left + cxEnd
                Case WMSZ_TOPLEFT
                    rc.Left = rc.Right - cxEnd
                    rc.Top = rc.Bottom - cyEnd
                Case WMSZ_TOPRIGHT
                    rc.Top = rc.Bottom - cyEnd
                    rc.Right = rc.Left + cxEnd
            End Select

            ' The system uses whatever rectangle lParam points at when this returns, so the
            ' snapped size takes effect only after this copy back.
            RtlMoveMemory(lParam, rc, Len(rc))

            Return 0
        End Function

        '-- Prevents window from being
        '   maximised or resized to a size which will occupy the entire
        '   height or width of the screen if docked on the left/right or
        '   top/bottom of the screen respectively.
        '   (As this generates a WM_NCPAINT message the result is that
        '   the drawing order on Win95 gets messed up and the appbar does not
        '   repaint correctly since the DefWindowProc() for WM_NCPAINT seems
        '   to immediately draw itself rather than send the WM_PAINTs in the
        '   system message queue.)
        '
        '   NOTE: Under Win95, this is a real hassle and bars overlapping windows
        '   may have to do a RedrawWindow to get everything drawn correctly.

        Friend Function DockableBar_WM_GETMINMAXINFO(ByVal lpMinMaxInfo As IntPtr) As Int32
            Dim mmi As MINMAXINFO
            RtlMoveMemory(mmi, lpMinMaxInfo, Len(mmi))

            ' A floating bar uses the floating limits. A docked bar uses MinimumDock and at most
            ' the screen size.
            If Edge = ABEdge.ABE_FLOAT Then
                mmi.ptMinTrackSize.X = Me.m_szMinimum.X
                mmi.ptMinTrackSize.Y = Me.m_szMinimum.Y
                mmi.ptMaxTrackSize.X = Me.m_szMaximum.X
                mmi.ptMaxTrackSize.Y = Me.m_szMaximum.Y
            Else
                mmi.ptMinTrackSize.X = Me.m_szMinProposed.X
                mmi.ptMinTrackSize.Y = Me.m_szMinProposed.Y

                mmi.ptMaxTrackSize.X = GetSystemMetrics(SM_CXSCREEN)
                mmi.ptMaxTrackSize.Y = GetSystemMetrics(SM_CYSCREEN)

                ' Left and right docks cap the width at MaximumDock.X. Top and bottom docks cap
                ' the height at MaximumDock.Y.
                If Not Me.ABIsVertical(Edge) Then
                    mmi.ptMaxTrackSize.X = m_szMaxProposed.X
                End If

                If Not ABIsHorizontal(Edge) Then
                    mmi.ptMaxTrackSize.Y = m_szMaxProposed.Y
                End If
            End If

            RtlMoveMemory(lpMinMaxInfo, mmi, Len(mmi))
            Return 0
        End Function

        ''' <summary>
        ''' Handles the registered appbar callback, where wParam is the ABN_ notification and lParam
        ''' its argument.
        ''' </summary>
        Private Function DockableBar_WM_ACTIVATEAPP(ByVal wParam As IntPtr, _
                                                    ByVal lParam As IntPtr) As Int32
            Select Case wParam.ToInt32
                Case ABNotify.ABN_POSCHANGED
                    UpdateBar()
                Case ABNotify.ABN_FULLSCREENAPP
                    ' A nonzero lParam means a full-screen application has opened.
                    ABAutoHide(lParam.ToInt32 <> 0)
                Case ABNotify.ABN_WINDOWARRANGE
                    ABFullWindowDragOperation(lParam.ToInt32 <> 0)
            End Select

            Return 0
        End Function

        ''' <summary>
        ''' Works only when docked on an edge with roll enabled. Otherwise it returns False and
        ''' leaves rc unchanged. Only width and height are kept. The coordinate not set below
        ''' becomes 0.
        ''' </summary>
        Private Function ABResizeBar(ByVal bShow As Boolean, ByRef rc As RECT) As Boolean
            If Me.Edge = ABEdge.ABE_UNKNOWN Or Me.Edge = ABEdge.ABE_FLOAT Or Not Me.m_bRollUnroll Then Return False

            Dim x As Int32 = 0
            Dim y As Int32 = 0

            If bShow Then
                Select Case Me.Edge
                    Case ABEdge.ABE_RIGHT
                        x = GetSystemMetrics(SM_CXSCREEN) - (rc.Right - rc.Left)
                    Case ABEdge.ABE_BOTTOM
                        y = GetSystemMetrics(SM_CYSCREEN) - (rc.Bottom - rc.Top)
                End Select
            Else
                ' When rolled in, a strip two borders wide stays on screen to be hovered. Example:
                ' a 200-wide bar on the left with a 1-pixel border gets x = -(200 - 2) = -198.
                Dim bw As Int32 = 2 * GetSystemMetrics(SM_CXBORDER)
                Dim bh As Int32 = 2 * GetSystemMetrics(SM_CYBORDER)

                Select Case Me.Edge
                    Case ABEdge.ABE_LEFT
                        x = 0 - (rc.Right - rc.Left - bw)
                    Case ABEdge.ABE_RIGHT
                        x = GetSystemMetrics(SM_CXSCREEN) - bw
                    Case ABEdge.ABE_TOP
                        y = 0 - (rc.Bottom - rc.Top - bh)
                    Case ABEdge.ABE_BOTTOM
                        y = GetSystemMetrics(SM_CYSCREEN) - bh
                End Select
            End If

            rc.Right = x + (rc.Right - rc.Left)
            rc.Bottom = y + (rc.Bottom - rc.Top)
            rc.Left = x
            rc.Top = y

            Return True
        End Function

        ''' <summary>
        ''' Handles WM_MOVING. The pointer, not the window rectangle, chooses the edge. The
        ''' rectangle in lParam is replaced by the size and place for that edge.
        ''' </summary>
        Friend Function AppBarWinIniChange(ByVal lParam As IntPtr) As Int32
            Dim rc As New RECT()
            Dim ptTray As POINTS
            Dim edgeNew As ABEdge

            RtlMoveMemory(rc, lParam, Marshal.SizeOf(rc))
            ptTray = GetPointerPos()
            edgeNew = ABFromPt(ptTray)

            ' Tested before m_abEdgeProposed is updated, so the floating rectangle is placed only
            ' once, when the drag first turns floating.
            If Not m_abEdgeProposed = ABEdge.ABE_FLOAT And edgeNew = ABEdge.ABE_FLOAT Then
                ' Drag has begun, use the receptor sizes for the
                ' floating window.
                Dim cx As Integer
                Dim cy As Integer

                rc = m_rcEndWindow

                cx = rc.Right - rc.Left
                cy = rc.Bottom - rc.Top

                ' Center the floating window horizontally on the pointer with its top at the
                ' pointer. Example: width 300 and pointer x 500 give left 350 and right 650.
                rc.Left = ptTray.x - cx \ 2
                rc.Top = ptTray.y
                rc.Right = (ptTray.x - cx \ 2) + cx
                rc.Bottom = ptTray.y + cy
            End If

            m_abEdgeProposed = edgeNew
            ' Leaves the rectangle alone for ABE_FLOAT and replaces it with the dock area for a
            ' docked edge.
            ABGetSizeAndPosition(edgeNew, rc)

            ' During the drag the frame changes only when full-window drag is on.
            ABSetStyle(True, edgeNew)

            RtlMoveMemory(lParam, rc, Len(rc))

            Return 0
        End Function

        Friend Function DockableBar_WM_DISPLAYCHANGE() As Int32
            m_abEdgeProposed = Edge

            Return 0
        End Function

        ''' <summary>
        ''' Ends a move or size. It clears the proposed edge so Me.Edge returns the committed one.
        ''' If the edge did not change, the new thickness is kept as the dock size. If the drag
        ''' ended floating, the floating rectangle is saved. The proposed edge is then committed.
        ''' </summary>
        Friend Function DockableBar_WM_WINDOWPOSCHANGED() As Int32
            Dim abEdgePrev As ABEdge
            Dim rc As RECT

            abEdgePrev = m_abEdgeProposed
            m_abEdgeProposed = ABEdge.ABE_UNKNOWN

            GetWindowRect(Me.Handle, rc)

            ' Equal edges mean the bar was resized in place rather than moved to another edge.
            If Me.Edge = abEdgePrev Then
                Select Case Me.Edge
                    Case ABEdge.ABE_LEFT, ABEdge.ABE_RIGHT
                        m_nVerticalDockSize = rc.Right - rc.Left
                    Case ABEdge.ABE_TOP, ABEdge.ABE_BOTTOM
                        m_nHorizontalDockSize = rc.Bottom - rc.Top
                End Select
            End If

            If abEdgePrev = ABEdge.ABE_FLOAT Then
                If Me.Edge = ABEdge.ABE_FLOAT Then
                    m_rcEndWindow = rc
                Else
                    Dim cx As Int32 = rc.Right - rc.Left
                    Dim cy As Int32 = rc.Bottom - rc.Top
                    Dim rcMainwin As RECT

                    SystemParametersInfo(SPI_GETWORKAREA, 0, rcMainwin, 0)

                    ' A docked window that fills the work area in either direction would make a
                    ' floating window too large, so the earlier floating size is kept. Example: a
                    ' 1040-pixel-high work area and a 1080-pixel-high bar docked on the left.
                    If cx >= (rcMainwin.Right - rcMainwin.Left) Or _
                       cy >= (rcMainwin.Bottom - rcMainwin.Top) Then
                        cx = m_rcEndWindow.Right - m_rcEndWindow.Left
                        cy = m_rcEndWindow.Bottom - m_rcEndWindow.Top
                    End If

                    m_rcEndWindow.Left = rc.Left
                    m_rcEndWindow.Top = rc.Top
                    m_rcEndWindow.Right = rc.Left + cx
                    m_rcEndWindow.Bottom = rc.Top + cy
                End If
            End If

            ' The setter does the shell SETPOS, z-order and style work for the final edge.
            Edge = abEdgePrev
            Return 0
        End Function

        Friend Sub ABSetStyle(ByVal bProposed As Boolean, _
                              ByVal abEdgeProposed As ABEdge)
            Dim bFullDrag As Boolean
            SystemParametersInfo(SPI_GETDRAGFULLWINDOWS, 0, bFullDrag, 0)

            ' At commit the style is always set. During a drag it is set only with full-window
            ' drag, since otherwise only an outline moves.
            If bFullDrag Or Not bProposed Then
                ' A floating bar gets a caption and a system menu.
                If abEdgeProposed = ABEdge.ABE_FLOAT Then
                    SetWindowLong(Me.Handle, GWL_STYLE, 0, WS_CAPTION Or WS_SYSMENU, _
                                  SWP_FRAMECHANGED, False)
                Else
                    SetWindowLong(Me.Handle, GWL_STYLE, WS_CAPTION Or WS_SYSMENU, 0, _
                                  SWP_FRAMECHANGED, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' The extended style is replaced outright, not combined with the base value.
        ''' </summary>
        Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
            Get
                ' Remove caption and border, make a topmost tool window.
                Dim cp As CreateParams = MyBase.CreateParams
                cp.Style = cp.Style And Not WS_CAPTION
                cp.Style = cp.Style And Not &H800000 ' WS_BORDER
                cp.ExStyle = &H88 ' WS_EX_TOOLWINDOW Or WS_EX_TOPMOST
                Return cp
            End Get
        End Property

        '-- Methods to access to underlying OS API

        Private Function GetPointerPos() As POINTS
            ' GetMessagePos gives the pointer position of the last message retrieved, with x in
            ' the low word and y in the high word. Example: &H01F40320 gives x 800 and y 500.
            Dim dw As Int32 = GetMessagePos()
            Dim pt As POINTS

            pt.x = CShort((dw << 16) >> 16)
            pt.y = CShort(dw >> 16)
            Return pt
        End Function

        Private Function ABFromPt(ByRef pt As POINTS) As ABEdge
            Return ABFromPtHelper(m_abFlags, pt)
        End Function

        Friend Function ABFromPtHelper(ByVal flags As ABFlags, _
                                      ByRef pt As POINTS) As ABEdge
            Dim edgeNearest As ABEdge

            Dim rcWork As RECT
            If (flags And ABFlags.ABF_ALLOWFLOAT) <> 0 Then
                SystemParametersInfo(SPI_GETWORKAREA, 0, rcWork, 0)
                ' Shrink the work area by a scroll-bar width and height. Only a pointer in the
                ' band left along each edge docks. Anywhere inside, the bar floats.
                InflateRect(rcWork, -GetSystemMetrics(SM_CXVSCROLL), -GetSystemMetrics(SM_CYHSCROLL))
                ' With no edge allowed, floating is the only choice.
                If PtInRect(rcWork, pt) Or Not ABIsAllowed(flags) Then
                    Return ABEdge.ABE_FLOAT
                End If
            End If

            Dim cxScreen As Int32
            Dim cyScreen As Int32
            cxScreen = GetSystemMetrics(SM_CXSCREEN)
            cyScreen = GetSystemMetrics(SM_CYSCREEN)

            Dim Midle As POINTS
            With Midle
                .x = cxScreen \ 2
                .y = cyScreen \ 2
            End With

            Dim delta As POINTS
            With delta
                .x = pt.x - Midle.x
                .y = pt.y - Midle.y
            End With

            ' The screen diagonals split the screen into four triangles, and this test picks the
            ' left/right pair. Example: a 1920x1080 screen and pointer (1900, 600) give dx 940 and
            ' dy 60. Since 60 * 1920 = 115200 <= 940 * 1080 = 1015200, the edge is right.
            Dim rel_size As Boolean = Math.Abs(delta.y) * cxScreen <= Math.Abs(delta.x) * cyScreen
            If rel_size Then
                If (0 <= delta.x) Then
                    edgeNearest = ABEdge.ABE_RIGHT
                Else
                    edgeNearest = ABEdge.ABE_LEFT
                End If
            ElseIf (0 <= delta.y) Then
                edgeNearest = ABEdge.ABE_BOTTOM
            Else
                edgeNearest = ABEdge.ABE_TOP
            End If

            ' Fall back when the nearest edge is not allowed.
            Dim edgeAvailabile As ABEdge
            ' A disallowed edge falls back to floating when that is allowed. Otherwise the bar
            ' stays on its committed edge.
            If (flags And ABFlags.ABF_ALLOWFLOAT) <> 0 Then
                edgeAvailabile = ABEdge.ABE_FLOAT
            Else
                edgeAvailabile = Me.m_abEdge
            End If

            Select Case edgeNearest
                Case ABEdge.ABE_LEFT
                    If (flags And ABFlags.ABF_ALLOWLEFT) = 0 Then edgeNearest = edgeAvailabile
                Case ABEdge.ABE_TOP
                    If (flags And ABFlags.ABF_ALLOWTOP) = 0 Then edgeNearest = edgeAvailabile
                Case ABEdge.ABE_RIGHT
                    If (flags And ABFlags.ABF_ALLOWRIGHT) = 0 Then edgeNearest = edgeAvailabile
                Case ABEdge.ABE_BOTTOM
                    If (flags And ABFlags.ABF_ALLOWBOTTOM) = 0 Then edgeNearest = edgeAvailabile
            End Select

            Return edgeNearest
        End Function

        ''' <summary>
        ''' Computes the screen rectangle for a docked edge. For ABE_FLOAT the rectangle passed in
        ''' is left unchanged.
        ''' </summary>
        Private Sub ABGetSizeAndPosition(ByVal abEdgeProposed As ABEdge, ByRef rcProposed As RECT)
            If (abEdgeProposed <> ABEdge.ABE_FLOAT) Then
                rcProposed.Left = 0
                rcProposed.Top = 0
                rcProposed.Right = GetSystemMetrics(SM_CXSCREEN)
                rcProposed.Bottom = GetSystemMetrics(SM_CYSCREEN)

                ' ABM_QUERYPOS lets the shell shrink the full-screen rectangle to the space not
                ' taken by other bars. A rolling bar lies over other windows, so it does not ask.
                If Not (Me.m_bRollUnroll) Then
                    ' ABM_QUERYPOS
                    ABSendMessage(ABMsg.ABM_QUERYPOS, abEdgeProposed, 0, rcProposed)
                End If

                ' Trim to the dock thickness. Example: right edge on a 1920-wide screen with
                ' VerticalDockSize 120 gives Left 1800.
                Select Case abEdgeProposed
                    Case ABEdge.ABE_LEFT
                        rcProposed.Right = rcProposed.Left + m_nVerticalDockSize
                    Case ABEdge.ABE_TOP
                        rcProposed.Bottom = rcProposed.Top + m_nHorizontalDockSize
                    Case ABEdge.ABE_RIGHT
                        rcProposed.Left = rcProposed.Right - m_nVerticalDockSize
                    Case ABEdge.ABE_BOTTOM
                        rcProposed.Top = rcProposed.Bottom - m_nHorizontalDockSize
                End Select
            End If
        End Sub

        Friend Function ABIsHorizontal(ByVal dockEdge As ABEdge) As Boolean
            If (dockEdge = ABEdge.ABE_LEFT Or dockEdge = ABEdge.ABE_RIGHT) Then
                Return True
            End If
            Return False
        End Function

        Friend Function ABIsVertical(ByVal dockEdge As ABEdge) As Boolean
            If (dockEdge = ABEdge.ABE_TOP Or dockEdge = ABEdge.ABE_BOTTOM) Then
                Return True
            End If
            Return False
        End Function

        Friend Function ABIsFloat(ByVal dockEdge As ABEdge) As Boolean
            Return dockEdge = ABEdge.ABE_FLOAT
        End Function

        Friend Function ABIsAllowed(ByVal flags As ABFlags) As Boolean
            Return (flags And (ABFlags.ABF_ALLOWLEFT _
                                Or ABFlags.ABF_ALLOWRIGHT _
                                Or ABFlags.ABF_ALLOWTOP _
                                Or ABFlags.ABF_ALLOWBOTTOM _
                                )) <> 0
        End Function

        Friend Function ABIsHorizontal(ByVal flags As ABFlags) As Boolean
            Return (flags And (ABFlags.ABF_ALLOWLEFT Or ABFlags.ABF_ALLOWRIGHT)) <> 0
        End Function

        Friend Function ABIsVertical(ByVal flags As ABFlags) As Boolean
            Return (flags And (ABFlags.ABF_ALLOWTOP Or ABFlags.ABF_ALLOWBOTTOM)) <> 0
        End Function

        ''' <summary>
        ''' Returns False and touches nothing when the style would not change, which avoids a
        ''' needless hide and show. Six arguments select this helper instead of the three-argument
        ''' API import.
        ''' </summary>
        Private Function SetWindowLong(ByVal hwnd As IntPtr, _
                        ByVal nStyleOffset As Int32, _
                        ByVal dwRemove As Int32, _
                        ByVal dwAdd As Int32, _
                        ByVal nFlags As Int32, _
                        ByVal bRefresh As Boolean) As Boolean

            Dim dwStylePrev As Int32
            Dim dwStyleNew As Int32

            dwStylePrev = GetWindowLong(hwnd, nStyleOffset)
            dwStyleNew = (dwStylePrev And Not (dwRemove)) Or dwAdd
            If (dwStylePrev = dwStyleNew) Then
                Return False
            End If

            If bRefresh Then
                ' Hide the bar while its style changes.
                ShowWindow(hwnd, SW_HIDE)
            End If

            SetWindowLong(hwnd, nStyleOffset, dwStyleNew)

            If bRefresh Then
                ' Show the bar again with its new style.
                ShowWindow(hwnd, SW_SHOW)
            End If

            If (nFlags <> 0) Then
                ' Even if window is hidden, don't show it just by changing style.
                ' (e.g., SWP_FRAMECHANGED, which some might otherwise enter nFlags call.)
                SetWindowPos(hwnd, 0, 0, 0, 0, 0, _
                             SWP_NOACTIVATE Or SWP_NOZORDER Or _
                             SWP_NOMOVE Or SWP_NOSIZE Or nFlags)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Both the right and the bottom edge count as inside.
        ''' </summary>
        Private Function PtInRect(ByRef rc As RECT, ByRef pt As POINTS) As Boolean
            Return pt.x >= rc.Left And _
                   pt.x <= rc.Right And _
                   pt.y >= rc.Top And _
                   pt.y <= rc.Bottom
        End Function

        ''' <summary>
        ''' ABM_GETAUTOHIDEBAR returns the handle of the auto-hide bar on an edge. The first edge
        ''' holding this window wins, and ABE_UNKNOWN means none does.
        ''' </summary>
        Private Function GetHiddenEdge() As ABEdge
            If Me.Handle.ToInt32() = ABGetAutoHideBar(ABEdge.ABE_LEFT) Then
                Return ABEdge.ABE_LEFT
            ElseIf Me.Handle.ToInt32() = ABGetAutoHideBar(ABEdge.ABE_TOP) Then
                Return ABEdge.ABE_TOP
            ElseIf Me.Handle.ToInt32() = ABGetAutoHideBar(ABEdge.ABE_RIGHT) Then
                Return ABEdge.ABE_RIGHT
            ElseIf Me.Handle.ToInt32() = ABGetAutoHideBar(ABEdge.ABE_BOTTOM) Then
                Return ABEdge.ABE_BOTTOM
            End If
            Return ABEdge.ABE_UNKNOWN
        End Function

        ''' <summary>
        ''' Moves the window to rcEnd. The move is animated only when animation is on, full-window
        ''' drag is enabled and the rectangle actually changes. The loop runs on the calling thread
        ''' and returns only after the duration.
        ''' </summary>
        Private Sub ABSetEndWindow(ByRef rcEnd As RECT)

            Dim bAnimation As Boolean
            SystemParametersInfo(SPI_GETDRAGFULLWINDOWS, 0, bAnimation, 0)

            Dim rcStart As RECT
            GetWindowRect(Me.Handle, rcStart)

            If m_bAnimate And bAnimation And _
                    (rcStart.Left <> rcEnd.Left Or _
                    rcStart.Top <> rcEnd.Top Or _
                    rcStart.Right <> rcEnd.Right Or _
                    rcStart.Bottom <> rcEnd.Bottom) Then

                Dim endTime As Int32
                Dim startTime As Int32 = GetTickCount()
                Dim nowTime As Int32

                ' offset by time to keep "constant" animation speed
                endTime = startTime + Me.m_nAnimationDuration
                Dim nWidth, nHeight As Int32
                nowTime = startTime
                While nowTime < endTime

                    Dim nLeft, nTop As Int32

                    ' Linear interpolation by elapsed time. Example: left going from 0 to -198
                    ' over 200 ms, after 100 ms, gives 0 - (198 * 100 \ 200) = -99.
                    nLeft = rcStart.Left - ((rcStart.Left - rcEnd.Left) * (nowTime - startTime _
                                     ) \ (m_nAnimationDuration))
                    nTop = rcStart.Top - ((rcStart.Top - rcEnd.Top) * (nowTime - startTime _
                                   ) \ (m_nAnimationDuration))

                    nWidth = rcStart.Right - rcStart.Left - ((rcStart.Right - rcStart.Left _
                                                      ) - (rcEnd.Right - rcEnd.Left) _
                                                      ) * (nowTime - startTime _
                                                      ) \ (m_nAnimationDuration)

                    nHeight = rcStart.Bottom - rcStart.Top - ((rcStart.Bottom - rcStart.Top _
                                                       ) - (rcEnd.Bottom - rcEnd.Top) _
                                                       ) * (nowTime - startTime _
                                                       ) \ (m_nAnimationDuration)

                    ' Show the move
                    SetWindowPos(Me.Handle, 0, nLeft, nTop, nWidth, nHeight, _
                                 SWP_NOACTIVATE Or SWP_NOZORDER Or SWP_FRAMECHANGED _
                                 )

                    ' Then repaint the window.
                    UpdateWindow(Me.Handle)

                    ' Remember the new time.
                    nowTime = GetTickCount()
                End While
            End If

            ' Set the final window extent now
            Me.Left = rcEnd.Left
            Me.Top = rcEnd.Top
            Me.Width = rcEnd.Right - rcEnd.Left
            Me.Height = rcEnd.Bottom - rcEnd.Top
        End Sub

#End Region

#Region " Win32 API "

        '--- Win32 API.

        ' Summary:
        '     Provides access to the Win32 SHAppBarMessage() function.
        ' Parameters:
        '   dwMessage:
        '     One of the ABMsg constants.
        '   pData:
        '     Pointer to a structure with the input data.
        ' Return Value:
        '     SHAppBarMessage() is a multi-use function. The return value depends on the
        '     message sent.
        <DllImport("SHELL32", CallingConvention:=CallingConvention.StdCall)> _
        Private Shared Function SHAppBarMessage(ByVal dwMessage As Int32, _
                                                ByRef pData As APPBARDATA) As UInt32
        End Function

        <DllImport("USER32", EntryPoint:="GetSystemMetrics")> _
        Private Shared Function GetSystemMetrics(ByVal Index As Int32) As Int32
        End Function

        <DllImport("User32.dll", ExactSpelling:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function MoveWindow(ByVal hWnd As IntPtr, _
                                           ByVal x As Int32, ByVal y As Int32, _
                                           ByVal cx As Int32, ByVal cy As Int32, _
                                           ByVal repaint As Boolean) As Boolean
        End Function

        <DllImport("User32.dll", CharSet:=CharSet.Auto)> _
        Private Shared Function RegisterWindowMessage(ByVal msg As String) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function GetActiveWindow() As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function GetWindowRect(ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Int32
        End Function

        ''' <summary>
        ''' These overloads copy raw bytes between a message pointer and a structure. ByteLen must
        ''' equal the structure size.
        ''' </summary>
        <System.Runtime.InteropServices.DllImport("kernel32")> _
        Private Shared Function RtlMoveMemory(ByVal pDest As IntPtr, ByRef pSource As MINMAXINFO, ByVal ByteLen As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("kernel32")> _
        Private Shared Function RtlMoveMemory(ByRef pDest As MINMAXINFO, ByVal pSource As IntPtr, ByVal ByteLen As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("kernel32")> _
        Private Shared Function RtlMoveMemory(ByVal pDest As IntPtr, ByRef pSource As RECT, ByVal ByteLen As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("kernel32")> _
        Private Shared Function RtlMoveMemory(ByRef pDest As RECT, ByVal pSource As IntPtr, ByVal ByteLen As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function GetMessagePos() As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("kernel32")> _
        Private Shared Function GetTickCount() As Int32
        End Function

        <DllImport("user32", EntryPoint:="SystemParametersInfoA")> _
        Private Shared Function SystemParametersInfo(ByVal uAction As Int32, _
                                         ByVal uParam As Int32, _
                                         ByRef lpvParam As Boolean, _
                                         ByVal fuWinIni As Int32) As Int32
        End Function

        <DllImport("user32", EntryPoint:="SystemParametersInfoA")> _
        Private Shared Function SystemParametersInfo(ByVal uAction As Int32, _
                                         ByVal uParam As Int32, _
                                         ByRef lpvParam As RECT, _
                                         ByVal fuWinIni As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function UpdateWindow(ByVal hwnd As IntPtr) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function InflateRect(ByRef lpRect As RECT, ByVal x As Int32, ByVal y As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32", EntryPoint:="SetWindowLongA")> _
        Private Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, ByVal hWndInsertAfter As Int32, _
                                             ByVal x As Int32, ByVal y As Int32, ByVal cx As Int32, _
                                             ByVal cy As Int32, ByVal wFlags As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32")> _
        Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Int32) As Int32
        End Function

        <System.Runtime.InteropServices.DllImport("user32", EntryPoint:="GetWindowLongA")> _
        Private Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Int32) As Int32
        End Function

#End Region

    End Class

End Namespace
