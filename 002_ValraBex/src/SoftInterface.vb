' Saves and restores where each application form sits, and supplies the text of interface
' captions. Placement is kept per form under the registry key "Windows\<form name>" (State, Left,
' Top, Width, Height) through the Reg helper. WinSetIn, WindowPositions and FormMonitor read these
' values back when a form opens, and WinSetOut and WindowPositions write them when it closes;
' options under "Options\WindowsModes" decide whether that happens and which monitor is used.
' WinFull, WinFullAnyWindows and WinPos size, move or raise windows through the user32
' SetWindowPos call. GetCaption reads either an INI section cached into the shared IniStrings by
' Preprocess or PreprocessCustom (until Release), or the language file on every call. Nearly every
' method runs under On Error Resume Next, so a failing step is skipped and the next one runs.
Option Compare Text
Imports System.IO

''' <summary>
''' Because of Option Compare Text, every string =, &lt;&gt;, &gt; and Select Case test in this
''' class ignores case, and so do the InStr device-name matches. So "processor" hits the "Processor"
''' case, and a stored "primary" counts as "Primary".
''' </summary>
Public Class SoftInterface
    ''' <summary>
    ''' Insert-after values for SetWindowPos: -1 puts the window above all non-topmost windows and
    ''' keeps it there, and -2 puts it above non-topmost windows while removing topmost status.
    ''' </summary>
    Private Const hWnd_NOTOPMOST As Short = -2
    Private Const hWnd_TOP As Short = 0
    Private Const hWnd_TOPMOST As Short = -1
    ''' <summary>
    ''' SetWindowPos flag bits. Each constant is a distinct bit, so adding them as WinPos does
    ''' equals Or-ing them; for example SWP_SHOWWINDOW + SWP_NOSIZE is &amp;H41.
    ''' </summary>
    Private Const SWP_SHOWWINDOW As Short = &H40
    Private Const SWP_HIDEWINDOW As Short = &H80
    Private Const SWP_NOMOVE As Short = &H2
    Private Const SWP_NOSIZE As Short = &H1
    ''' <summary>
    ''' X and Y are screen pixels for the window's top-left corner, and cx and cy are its size. The
    ''' flags can tell the call to ignore the size (SWP_NOSIZE) or the position (SWP_NOMOVE).
    ''' </summary>
    Private Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    Private Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' True only while IniStrings holds a section with at least one entry. GetCaption uses it to
    ''' choose the cached lookup over reading the language file.
    ''' </summary>
    Private Shared Preprocessed As Boolean
    ''' <summary>
    ''' Entries of the cached INI section. GetCaption reads them by a 1-based position, and they are
    ''' Nothing after Release.
    ''' </summary>
    Public Shared IniStrings As String()
    ''' <summary>
    ''' Declared Unicode against the W entry point, so the preallocated buffer string receives wide
    ''' characters. The return value is the number of characters copied, not counting the
    ''' terminator.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Backing field for StartModeTray; nothing else in this class reads or writes it.
    ''' </summary>
    Private Shared vStartModeTray As Boolean
    ''' <summary>
    ''' Called as a form opens, and returns the window state the caller should apply. For the
    ''' dialogs in the first list, the saved placement is always restored and Normal is returned.
    ''' For any other form, placement is restored and Maximized returned only when its WindowsModes
    ''' flag is set or the interface is not tabbed. Otherwise it returns Minimized without touching
    ''' placement.
    ''' </summary>
    Public Shared Function WinSetIn(ByRef GenForma As Form, ByVal AllPositions As Boolean) As FormWindowState
        On Error Resume Next
        ' Manual start position is needed so the Left, Top and SetBounds values applied by
        ' WindowPositions are kept when the form is shown, rather than replaced by a position
        ' Windows chooses.
        GenForma.StartPosition = FormStartPosition.Manual
        Select Case GenForma.Name
            Case "Processor", "GenOptions", "GenOptionsPlayers", "ArchiverOptions", "CopyMoveTo", _
            "DictionariesManager", "DailySchedulerWizard", "WeeklySchedulerWizard", "BookmarksSchedulerWizard"
                WindowPositions(GenForma, True, AllPositions)
                Return FormWindowState.Normal
            Case Else
                Dim GlobalBool1 As Boolean = True, WindowMode As Boolean = False, Tabbed As Boolean = True
                ' A stored value that does not convert to Boolean raises an error that is skipped,
                ' so WindowMode keeps its initial False here.
                WindowMode = Reg.GetValue(GlobalBool1, "Options\WindowsModes", GenForma.Name, "False")
                GlobalBool1 = True
                Tabbed = Reg.GetValue(GlobalBool1, "Interface", "Tabbed", True)
                ' Example: with a WindowsModes value of False and Tabbed True, the condition is
                ' False Or False, so the form's placement is not restored and Minimized is
                ' returned.
                If WindowMode Or (Not Tabbed) Then
                    WindowPositions(GenForma, True, AllPositions)
                    Return FormWindowState.Maximized
                End If
        End Select
        Return FormWindowState.Minimized
    End Function

    ''' <summary>
    ''' Counterpart of WinSetIn for closing a form: it saves placement through WindowPositions in
    ''' save mode. That call writes nothing unless the global WindowsPosition option is on.
    ''' </summary>
    Public Shared Sub WinSetOut(ByRef GenForma As Form, ByVal AllPositions As Boolean)
        On Error Resume Next
        Select Case GenForma.Name
            Case "Processor", "GenOptions", "GenOptionsPlayers", "ArchiverOptions", "CopyMoveTo", _
            "DictionariesManager", "DailySchedulerWizard", "WeeklySchedulerWizard", "BookmarksSchedulerWizard"
                WindowPositions(GenForma, False, AllPositions)
            Case Else

                ' WindowMode starts True here, unlike in WinSetIn. If the stored value fails to
                ' convert, the error is skipped, WindowMode stays True, and the placement is still
                ' saved.
                Dim GlobalBool1 As Boolean = True, WindowMode As Boolean = True, Tabbed As Boolean = True
                WindowMode = Reg.GetValue(GlobalBool1, "Options\WindowsModes", GenForma.Name, "False")
                GlobalBool1 = True
                Tabbed = Reg.GetValue(GlobalBool1, "Interface", "Tabbed", True)
                ' Saves when the form is windowed or the interface is tabbed. A form that is
                ' neither is not saved; for example, WindowMode False with Tabbed False gives
                ' False Or False.
                If (WindowMode Or Tabbed) = True Then
                    WindowPositions(GenForma, False, AllPositions)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Turns a form into a borderless window that covers a whole monitor, chosen by the
    ''' "FullScreenMonitor" option. "Primary" selects the primary screen. Any other value first
    ''' selects the screen holding Helper.ProcessorHwnd, and then, if there is more than one screen,
    ''' the first screen whose DeviceName contains the stored text.
    ''' </summary>
    Public Shared Sub WinFull(ByVal GlbForm As Form, Optional ByVal MakeVisible As Boolean = True)
        On Error Resume Next
        GlbForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Dim GlobalBool1 As Boolean = True, LocalMonitorX As String = Reg.GetValue(GlobalBool1, "Options\WindowsModes", "FullScreenMonitor", "Primary"), LocalMonitor As Screen
        Dim I As Integer
        If LocalMonitorX = "Primary" Then
            LocalMonitor = Screen.PrimaryScreen
        Else
            LocalMonitor = Screen.FromHandle(Helper.ProcessorHwnd)
        End If
        ' With a single monitor the stored name is never matched, so the screen chosen above stays
        ' in use.
        If (Screen.AllScreens.Length > 1) Then
            If (LocalMonitorX > "") And (LocalMonitorX <> "Primary") Then
                For I = 0 To Screen.AllScreens.Length - 1
                    If InStr(Screen.AllScreens(I).DeviceName, LocalMonitorX) > 0 Then
                        LocalMonitor = Screen.AllScreens(I)
                        Exit For
                    End If
                Next
            End If
        End If

        ' The window is placed at the monitor's left edge with a Y of 0, not Bounds.Y, and sized
        ' to the full monitor bounds. An insert-after of 0 puts it at the top of the z-order.
        ' Example: a monitor at Bounds (1920, 0, 1280, 1024) gives a window at 1920,0 sized 1280
        ' by 1024.
        SetWindowPos(GlbForm.Handle.ToInt32, 0, LocalMonitor.Bounds.X, 0, LocalMonitor.Bounds.Width, LocalMonitor.Bounds.Height, SWP_HIDEWINDOW)
        GlbForm.Show()
        If MakeVisible Then GlbForm.Visible = True
        GlbForm.TopLevel = True
        ' TopMost keeps the full-screen window above ordinary windows after it is shown.
        GlbForm.TopMost = True
    End Sub
    ''' <summary>
    ''' Same full-screen treatment as WinFull, but it reads no registry option. The target is
    ''' whichever screen Screen.FromHandle reports for the form's own handle, and the form is always
    ''' made visible.
    ''' </summary>
    Public Shared Sub WinFullAnyWindows(ByVal GlbForm As Form)
        On Error Resume Next
        GlbForm.FormBorderStyle = Windows.Forms.FormBorderStyle.None
        Dim LocalMonitor As Screen
        LocalMonitor = Screen.FromHandle(GlbForm.Handle)
        SetWindowPos(GlbForm.Handle.ToInt32, 0, LocalMonitor.Bounds.X, 0, LocalMonitor.Bounds.Width, LocalMonitor.Bounds.Height, SWP_HIDEWINDOW)
        GlbForm.Show()
        GlbForm.Visible = True
        GlbForm.TopLevel = True
        GlbForm.TopMost = True
    End Sub

    ''' <summary>
    ''' Restores a form's saved bounds and window state onto the monitor stored under "&lt;form
    ''' name&gt;Monitor". The first screen whose DeviceName contains that text is used; otherwise
    ''' the primary screen is used. The position is then pulled onto that monitor and the size
    ''' capped to it.
    ''' </summary>
    Public Shared Sub FormMonitor(ByVal GlbForm As Form)
        On Error Resume Next

        With GlbForm
            Dim LocalMonitor As Screen = Screen.PrimaryScreen
            Dim GlobalBool1 As Boolean, LocalMonitorX As String
            Dim LocalRect As Rectangle
            Dim LocalWindowState As Integer
            ' With a single monitor the registry value is not read, and the primary screen is
            ' used.
            If (Screen.AllScreens.Length > 1) Then
                GlobalBool1 = True
                LocalMonitorX = Reg.GetValue(GlobalBool1, "Options\WindowsModes", .Name & "Monitor", "Primary")
                If (LocalMonitorX > "") And (LocalMonitorX <> "Primary") Then
                    For LocalCount As Integer = 0 To Screen.AllScreens.Length - 1
                        If InStr(Screen.AllScreens(LocalCount).DeviceName, LocalMonitorX) > 0 Then
                            LocalMonitor = Screen.AllScreens(LocalCount)
                            Exit For
                        End If
                    Next
                End If
            End If
            ' ReadWindowLocation is given this monitor's bounds, so the size limits it passes to
            ' Mathematic.InRange come from the chosen screen.
            LocalRect = ReadWindowLocation(GlbForm, LocalMonitor.Bounds)
            ' On the primary monitor, only a position at or past the right or bottom edge is reset
            ' to the left or top edge. On another monitor, only a position left of or above it is
            ' moved in. Example: primary 1920 wide at Left 0 with X = 2000 gives X = 0; a
            ' secondary at Left 1920 with X = 100 gives X = 1920.
            If LocalMonitor.Primary Then
                If LocalRect.X >= LocalMonitor.Bounds.Left + LocalMonitor.Bounds.Width Then LocalRect.X = LocalMonitor.Bounds.Left
                If LocalRect.Y >= LocalMonitor.Bounds.Top + LocalMonitor.Bounds.Height Then LocalRect.Y = LocalMonitor.Bounds.Top
            Else
                If LocalRect.X < LocalMonitor.Bounds.Left Then LocalRect.X = LocalMonitor.Bounds.Left
                If LocalRect.Y < LocalMonitor.Bounds.Top Then LocalRect.Y = LocalMonitor.Bounds.Top
            End If


            If LocalRect.Width > LocalMonitor.Bounds.Width Then LocalRect.Width = LocalMonitor.Bounds.Width
            If LocalRect.Height > LocalMonitor.Bounds.Height Then LocalRect.Height = LocalMonitor.Bounds.Height
            GlobalBool1 = True
            ' The stored State is the integer of FormWindowState as WindowPositions saved it: 0
            ' Normal, 1 Minimized, 2 Maximized. Any other value leaves the form's state as it is.
            LocalWindowState = Reg.GetValue(GlobalBool1, "Windows\" & .Name, "State", 0)
            Select Case LocalWindowState
                Case 0
                    .WindowState = FormWindowState.Normal
                    .Activate()
                    ' Bounds are applied only in the Normal case; the minimized and maximized
                    ' cases keep the form's current normal bounds.
                    .SetBounds(LocalRect.X, LocalRect.Y, LocalRect.Width, LocalRect.Height)
                Case 1
                    .Activate()
                    .WindowState = FormWindowState.Minimized
                Case 2
                    .Activate()
                    .WindowState = FormWindowState.Maximized
            End Select
        End With
    End Sub

    ''' <summary>
    ''' Reads the saved Left, Top, Height and Width of a form. Height and Width each go through
    ''' Mathematic.InRange, with 400 or 600 as the first argument and the given bounds' height or
    ''' width as the third.
    ''' </summary>
    Private Shared Function ReadWindowLocation(ByRef GlbForm As Form, ByVal Boundsy As Rectangle) As Rectangle
        On Error Resume Next
        Dim GlobalBool1 As Boolean
        ' A new Rectangle starts at 0,0,0,0. If a registry read or conversion raises an error, On
        ' Error Resume Next skips that assignment, and the field stays 0.
        Dim ReadLocation As New Rectangle
        GlobalBool1 = True
        ReadLocation.X = Reg.GetValue(GlobalBool1, "Windows\" & GlbForm.Name, "Left", Nothing)

        GlobalBool1 = True
        ReadLocation.Y = Reg.GetValue(GlobalBool1, "Windows\" & GlbForm.Name, "Top", Nothing)

        GlobalBool1 = True
        Dim Value1 As Long = 400
        ReadLocation.Height = Mathematic.InRange(Value1, CLng(Reg.GetValue(GlobalBool1, "Windows\" & GlbForm.Name, "Height", Nothing)), Boundsy.Height)

        GlobalBool1 = True
        Value1 = 600
        ReadLocation.Width = Mathematic.InRange(Value1, CLng(Reg.GetValue(GlobalBool1, "Windows\" & GlbForm.Name, "Width", Nothing)), Boundsy.Width)
        Return ReadLocation
    End Function
    ''' <summary>
    ''' Returns the saved size when the form has a "Windows\&lt;name&gt;" key, read against the
    ''' primary screen's bounds. Otherwise it returns half the size of the screen the form is on;
    ''' for example, 1920 by 1080 gives 960 by 540.
    ''' </summary>
    Public Shared Function GetWindowSize(ByRef GlbForm As Form) As Size
        On Error Resume Next
        With GlbForm
            If Reg.KeyExists(True, "Windows\" & GlbForm.Name, Reg.ERegRoot.eRegRoot_HKeyCurrentUser) Then
                Dim LocalRect As Rectangle = ReadWindowLocation(GlbForm, Screen.PrimaryScreen.Bounds)
                Return New Size(LocalRect.Width, LocalRect.Height)
            Else
                Dim LocalScreenSize As Screen = Screen.FromControl(GlbForm)
                Return New Size(CInt(LocalScreenSize.Bounds.Width / 2), CInt(LocalScreenSize.Bounds.Height / 2))
            End If
        End With
    End Function

    ''' <summary>
    ''' Odczyt True restores placement from the registry and False saves it. AllPos chooses between
    ''' a full restore (state, position and size) and a restore of location plus the minimized state
    ''' only.
    ''' </summary>
    Public Shared Sub WindowPositions(ByRef GlbForm As Form, ByRef Odczyt As Boolean, ByRef AllPos As Boolean)
        On Error Resume Next
        Dim WinState As Integer, Recto As Rectangle, GlobalBool1 As Boolean

        GlobalBool1 = True
        ' When the global WindowsPosition option is off, a restore just puts the form at 1,1, and
        ' a save writes nothing.
        If CBool(Reg.GetValue(GlobalBool1, "Options\WindowsModes", "WindowsPosition", False)) = False Then
            If Odczyt Then
                GlbForm.Left = 1
                GlbForm.Top = 1
            End If
            Exit Sub

        End If
        With GlbForm
            If Odczyt Then
                If Reg.KeyExists(True, "Windows\" & .Name, Reg.ERegRoot.eRegRoot_HKeyCurrentUser) Then
                    GlobalBool1 = True
                    WinState = Reg.GetValue(GlobalBool1, "Windows\" & .Name, "State", 0)
                    ' Sizes are always read against the primary screen's bounds, whatever monitor
                    ' the form is on.
                    Recto = ReadWindowLocation(GlbForm, Screen.PrimaryScreen.Bounds)
                    If AllPos Then
                        Select Case WinState
                            Case 0
                                .WindowState = FormWindowState.Normal
                                .Activate()
                                .SetBounds(Recto.X, Recto.Y, Recto.Width, Recto.Height)
                            Case 1
                                .Activate()
                                .WindowState = FormWindowState.Minimized
                            Case 2
                                .Activate()
                                .WindowState = FormWindowState.Maximized
                        End Select
                    Else
                        .Activate()
                        ' BoundsSpecified.Location makes the zero width and height ignored, so the
                        ' form keeps its current size. Only the minimized state is reapplied, not
                        ' maximized.
                        .SetBounds(Recto.X, Recto.Y, 0, 0, BoundsSpecified.Location)
                        If WinState = 1 Then .WindowState = FormWindowState.Minimized
                    End If
                Else
                    ' A form with no saved key is placed at the top-left corner 0,0.
                    .SetBounds(0, 0, 0, 0, BoundsSpecified.Location)
                End If

            Else
                .Activate()
                GlobalBool1 = True
                ' The state is stored as its integer value, 0, 1 or 2, which is the form that
                ' FormMonitor and the restore branch read back.
                Reg.SetValue(GlobalBool1, "Windows\" & .Name, "State", .WindowState, Microsoft.Win32.RegistryValueKind.DWord)
                ' Left and Top are skipped while minimized, so the last on-screen position saved
                ' stays in place instead of the off-screen coordinates Windows gives minimized
                ' windows.
                If .WindowState <> FormWindowState.Minimized Then
                    GlobalBool1 = True
                    Reg.SetValue(GlobalBool1, "Windows\" & .Name, "Left", .Left, Microsoft.Win32.RegistryValueKind.DWord)
                    GlobalBool1 = True
                    Reg.SetValue(GlobalBool1, "Windows\" & .Name, "Top", .Top, Microsoft.Win32.RegistryValueKind.DWord)
                End If
                GlobalBool1 = True
                ' Width and Height are saved in every state; for a maximized form they hold the
                ' maximized size.
                Reg.SetValue(GlobalBool1, "Windows\" & .Name, "Width", .Width, Microsoft.Win32.RegistryValueKind.DWord)
                GlobalBool1 = True
                Reg.SetValue(GlobalBool1, "Windows\" & .Name, "Height", .Height, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Moves and z-orders a form through SetWindowPos. OnTop chooses topmost (-1) or not-topmost
    ''' (-2). UsePoz decides whether the form is moved, and UseMouseCoordOffset makes the offsets
    ''' relative to the cursor rather than absolute screen coordinates.
    ''' </summary>
    Public Shared Sub WinPos(ByVal GlbForm As Form, ByRef UsePoz As Boolean, ByRef PozXOffset As Integer, ByRef PozYOffset As Integer, ByRef OnTop As Boolean, Optional ByRef UseMouseCoordOffset As Boolean = True)
        On Error Resume Next

        Dim LocalPositionX As Integer
        Dim LocalPositionY As Integer
        Dim LactivateMode As Integer
        With GlbForm
            ' LactivateMode starts at 0, so it ends up exactly -1 or -2.
            If OnTop Then LactivateMode = LactivateMode + hWnd_TOPMOST Else LactivateMode = LactivateMode + hWnd_NOTOPMOST
            If UsePoz Then
                If UseMouseCoordOffset Then
                    ' Example: with the cursor at 500,300 and offsets 10,20, the form's top-left
                    ' goes to 510,320.
                    LocalPositionX = Windows.Forms.Cursor.Position.X + PozXOffset
                    LocalPositionY = Windows.Forms.Cursor.Position.Y + PozYOffset
                Else
                    LocalPositionX = PozXOffset
                    LocalPositionY = PozYOffset
                End If
                SetWindowPos(.Handle.ToInt32, LactivateMode, LocalPositionX, LocalPositionY, 0, 0, SWP_SHOWWINDOW + SWP_NOSIZE)
                ' The second call sends the same insert-after value with the move flag set, so the
                ' z-order is applied again without changing the new position.
                SetWindowPos(.Handle.ToInt32, LactivateMode, 0, 0, 0, 0, SWP_SHOWWINDOW + SWP_NOSIZE + SWP_NOMOVE)
            Else
                ' Without a position, the form is only brought forward and given its topmost or
                ' not-topmost status; its position and size are untouched.
                .BringToFront()
                SetWindowPos(.Handle.ToInt32, LactivateMode, 0, 0, 0, 0, SWP_NOSIZE + SWP_SHOWWINDOW + SWP_NOMOVE)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Plain shared flag with no logic beyond storing the value.
    ''' </summary>
    Public Shared Property StartModeTray() As Boolean
        Get
            Return vStartModeTray
        End Get
        Set(ByVal value As Boolean)
            vStartModeTray = value
        End Set
    End Property


    ''' <summary>
    ''' Loads the named section from the common INI file into IniStrings for GetCaption. Release
    ''' runs first, so if InitCommon or GetINISection fails, IniStrings stays Nothing, the Length
    ''' test raises an error that is skipped, and Preprocessed remains False.
    ''' </summary>
    Public Shared Sub Preprocess(ByVal IniOnlyFilename As String, ByVal IniSection As String)
        On Error Resume Next

        Release()
        Ini.InitCommon(IniOnlyFilename)
        IniStrings = Ini.GetINISection(IniSection)
        If IniStrings.Length > 0 Then Preprocessed = True Else Preprocessed = False
    End Sub
    ''' <summary>
    ''' Same as Preprocess, but with a full file name, passed to Ini.InitCustom, and the section
    ''' read through GetINISectionCustom.
    ''' </summary>
    Public Shared Sub PreprocessCustom(ByVal IniFilename As String, ByVal IniSection As String)
        On Error Resume Next

        Release()
        Ini.InitCustom(IniFilename)
        IniStrings = Ini.GetINISectionCustom(IniSection)
        If IniStrings.Length > 0 Then Preprocessed = True Else Preprocessed = False
    End Sub

    ''' <summary>
    ''' Drops the cached section, so GetCaption falls back to reading the language file.
    ''' </summary>
    Public Shared Sub Release()
        IniStrings = Nothing
        Preprocessed = False
    End Sub

    ''' <summary>
    ''' In cached mode, Position is a 1-based index and Feature is ignored; for example, "3" returns
    ''' IniStrings(2). A non-numeric or out-of-range position raises an error that is skipped,
    ''' LoadedString stays Nothing, and DefaultLoc is returned.
    ''' </summary>
    Public Shared Function GetCaption(ByVal Feature As String, ByVal Position As String, ByVal DefaultLoc As String) As String
        On Error Resume Next
        Dim Buffor As String, LoadedString As String
        If Preprocessed Then
            If Position Is Nothing Or Position = "" Then
                Return DefaultLoc
            End If
            LoadedString = IniStrings(CInt(Position) - 1)
            If LoadedString Is Nothing Then LoadedString = DefaultLoc
            Return LoadedString
        Else
            Dim Plik As String, Descr As Integer, Domyslny As String
            ' A 1024-character buffer limits a caption read from the file to at most 1023
            ' characters.
            Buffor = Space(1024)
            Domyslny = ""
            Dim Bufi As Integer = Buffor.Length
            ' The language file is Lang\<Helper.MyLang>\Interface.dat under the application
            ' folder. Feature is the section and Position the key, and the file is read on every
            ' call.
            Plik = Path.Combine(My.Application.Info.DirectoryPath, "Lang\" & Helper.MyLang & "\Interface.dat")
            Descr = GetPrivateProfileString(Feature, Position, Domyslny, Buffor, Bufi, Plik)
            ' Descr is the count of characters copied, so Substring cuts the value out of the
            ' space-filled buffer. A missing or empty key returns 0 because the default passed is
            ' "", and the code falls through to DefaultLoc.
            If Descr > 0 Then
                Return Buffor.Substring(0, Descr)
            Else
                ' Only the fallback is trimmed; a value found in the file is returned with its
                ' spaces kept.
                Return Trim(DefaultLoc)
            End If
        End If
    End Function

    ''' <summary>
    ''' Doubles ampersands so a WinForms caption shows a literal &amp; instead of an access-key
    ''' underline; for example, "Save &amp; Exit" becomes "Save &amp;&amp; Exit". If the text
    ''' already contains "&amp;&amp;" anywhere, it is returned unchanged, so "A &amp;&amp; B &amp;
    ''' C" stays as it is. The shared Declarations.Tempstring is overwritten as scratch space.
    ''' </summary>
    Public Shared Function CheckCaptionSyntax(ByVal Kaption As String) As String
        On Error Resume Next

        Declarations.Tempstring = Kaption
        If InStr(Declarations.Tempstring, "&") > 0 Then
            If InStr(Declarations.Tempstring, "&&") = 0 Then Declarations.Tempstring = Declarations.Tempstring.Replace("&", "&&")
        End If
        CheckCaptionSyntax = Declarations.Tempstring
    End Function

    ''' <summary>
    ''' Maps a form name, matched case-insensitively, to its Helper.MyFormsFocuses value.
    ''' "GenOptions" and "Options" both give GeneralOptions. A name not listed falls out of the
    ''' Select and returns the enum's zero value.
    ''' </summary>
    Public Shared Function AsgFormaToFocuses(ByRef NazwaFormy As String) As Helper.MyFormsFocuses
        On Error Resume Next
        Select Case NazwaFormy
            Case "Processor" : Return Helper.MyFormsFocuses.Processor
            Case "ReplaceSearch" : Return Helper.MyFormsFocuses.ReplaceSearch
            Case "VisualAnalyser" : Return Helper.MyFormsFocuses.VisualAnalyser
            Case "MathAnalyser" : Return Helper.MyFormsFocuses.MathAnalyser
            Case "BuyTicketsOnline" : Return Helper.MyFormsFocuses.BuyTicketsOnline
            Case "DrawManager" : Return Helper.MyFormsFocuses.DrawManager
            Case "CheckGameHits" : Return Helper.MyFormsFocuses.CheckGameHits
            Case "GamesDatabases" : Return Helper.MyFormsFocuses.GamesDatabases
            Case "Financial" : Return Helper.MyFormsFocuses.StatisticsFinancial
            Case "LottoNotepad" : Return Helper.MyFormsFocuses.LottoNotepad
            Case "NumbersReports" : Return Helper.MyFormsFocuses.NumbersReports
            Case "FileViewer" : Return Helper.MyFormsFocuses.FileViewer
            Case "Szyfry" : Return Helper.MyFormsFocuses.Cryptography
            Case "DrivesInfo" : Return Helper.MyFormsFocuses.DrivesInfo
            Case "PicturesConverter" : Return Helper.MyFormsFocuses.PicturesConventer
            Case "FolderInformation" : Return Helper.MyFormsFocuses.FolderInformation
            Case "MacrosEditor" : Return Helper.MyFormsFocuses.MacrosEditor
            Case "StartManager" : Return Helper.MyFormsFocuses.StartManager
            Case "Synchronizer" : Return Helper.MyFormsFocuses.Synchronizer
            Case "FTPClient" : Return Helper.MyFormsFocuses.FTPClient
            Case "FTPSites" : Return Helper.MyFormsFocuses.FTPSites
            Case "GenOptions", "Options" : Return Helper.MyFormsFocuses.GeneralOptions
            Case "LinkValidator" : Return Helper.MyFormsFocuses.LinkValidator
            Case "CDDVDWriter" : Return Helper.MyFormsFocuses.CDDVDWriter
            Case "PicViewer" : Return Helper.MyFormsFocuses.MainPictureView
            Case "TextEditor" : Return Helper.MyFormsFocuses.TextEditor
            Case "FileSearcher" : Return Helper.MyFormsFocuses.FileSearcher
            Case "LinkEditor" : Return Helper.MyFormsFocuses.LinkEditor
            Case "DictionariesManager" : Return Helper.MyFormsFocuses.DictionariesManager
            Case "ArchiverOptions" : Return Helper.MyFormsFocuses.ArchiverOptions
            Case "Renamer" : Return Helper.MyFormsFocuses.Renamer
            Case "CopyMoveTo" : Return Helper.MyFormsFocuses.CopyMoveTo
            Case "WindowsExplorer" : Return Helper.MyFormsFocuses.WindowsExplorer
            Case "WindowsManager" : Return Helper.MyFormsFocuses.WindowsManager
            Case "DailyScheduler" : Return Helper.MyFormsFocuses.DailyScheduler
            Case "PlaylistManager" : Return Helper.MyFormsFocuses.PlaylistManager
            Case "SimpleScheduler" : Return Helper.MyFormsFocuses.PlaybackScheduler
            Case "BookScheduler" : Return Helper.MyFormsFocuses.Bookmarks
            Case "MediaPlayer" : Return Helper.MyFormsFocuses.MediaPlayer
            Case "VideoPlayer" : Return Helper.MyFormsFocuses.VideoPlayer
            Case "Statistics" : Return Helper.MyFormsFocuses.StatisticsPlayback
            Case "WeeklyScheduler" : Return Helper.MyFormsFocuses.WeeklyScheduler
            Case "FullScreen" : Return Helper.MyFormsFocuses.FullScreen
            Case "PicViewer" : Return Helper.MyFormsFocuses.MainPictureView
            Case "SmallPlayer" : Return Helper.MyFormsFocuses.SmallPlayer
            Case "DirectCreator" : Return Helper.MyFormsFocuses.DirectCreator
            Case "CDDB" : Return Helper.MyFormsFocuses.Cddb
            Case "RadioStations" : Return Helper.MyFormsFocuses.RadioStation
            Case "LyricsEditor" : Return Helper.MyFormsFocuses.LyricsEditor
            Case "AudioEditor" : Return Helper.MyFormsFocuses.AudioEditor
            Case "CDGrabber" : Return Helper.MyFormsFocuses.CDGrabber
            Case "Recorder" : Return Helper.MyFormsFocuses.Recorder
            Case "VisualEditor" : Return Helper.MyFormsFocuses.VisualEditor
            Case "Predictions" : Return Helper.MyFormsFocuses.Predictions
            Case "Tagger" : Return Helper.MyFormsFocuses.Tagger
            Case "CDCatalog" : Return Helper.MyFormsFocuses.CDCataloger
            Case "PhotoAlbums" : Return Helper.MyFormsFocuses.PhotoAlbums
            Case "PlaylistDatabase" : Return Helper.MyFormsFocuses.PlaylistDatabase
            Case "MediaLibrary" : Return Helper.MyFormsFocuses.MediaLibrary
            Case "MediaScan" : Return Helper.MyFormsFocuses.MediaScanner
            Case "MathSystemsEditor" : Return Helper.MyFormsFocuses.MathSystemsEditor
            Case "CreateTickets" : Return Helper.MyFormsFocuses.CreateTickets
            Case "ManageMyTickets" : Return Helper.MyFormsFocuses.ManageMyTickets
            Case "MathematicalSystems" : Return Helper.MyFormsFocuses.MathematicalSystems
            Case "SystemPerformance" : Return Helper.MyFormsFocuses.SystemPerformance
            Case "GetDrawingsOnline" : Return Helper.MyFormsFocuses.GetDrawingsOnline
            Case "HistorySearch" : Return Helper.MyFormsFocuses.HistorySearch
            Case "LicenseStatus" : Return Helper.MyFormsFocuses.LicenseStatus
            Case "PlaylistConverter" : Return Helper.MyFormsFocuses.PlaylistConventer
            Case "EasyEditor" : Return Helper.MyFormsFocuses.EasyPlaylistEditor
            Case "PlaylistConverterWizard" : Return Helper.MyFormsFocuses.PlaylistConverterWizard
            Case "PlaylistDatabaseWizard" : Return Helper.MyFormsFocuses.PlaylistDatabaseWizard
            Case "PlaylisterWizard" : Return Helper.MyFormsFocuses.PlaylisterWizard

        End Select
    End Function

    ''' <summary>
    ''' Reverse of AsgFormaToFocuses. GeneralOptions maps back to "GenOptions", so the name
    ''' "Options" does not come back unchanged from a round trip. A value not listed returns
    ''' Nothing.
    ''' </summary>
    Public Shared Function AsgFormaToName(ByRef NazwaFormy As Helper.MyFormsFocuses) As String
        On Error Resume Next
        Select Case NazwaFormy
            Case Helper.MyFormsFocuses.Processor : Return "Processor"
            Case Helper.MyFormsFocuses.ReplaceSearch : Return "ReplaceSearch"
            Case Helper.MyFormsFocuses.VisualAnalyser : Return "VisualAnalyser"
            Case Helper.MyFormsFocuses.MathAnalyser : Return "MathAnalyser"
            Case Helper.MyFormsFocuses.BuyTicketsOnline : Return "BuyTicketsOnline"
            Case Helper.MyFormsFocuses.DrawManager : Return "DrawManager"
            Case Helper.MyFormsFocuses.CheckGameHits : Return "CheckGameHits"
            Case Helper.MyFormsFocuses.GamesDatabases : Return "GamesDatabases"
            Case Helper.MyFormsFocuses.StatisticsFinancial : Return "Financial"
            Case Helper.MyFormsFocuses.LottoNotepad : Return "LottoNotepad"
            Case Helper.MyFormsFocuses.NumbersReports : Return "NumbersReports"
            Case Helper.MyFormsFocuses.FileViewer : Return "FileViewer"
            Case Helper.MyFormsFocuses.Cryptography : Return "Szyfry"
            Case Helper.MyFormsFocuses.DrivesInfo : Return "DrivesInfo"
            Case Helper.MyFormsFocuses.PicturesConventer : Return "PicturesConverter"
            Case Helper.MyFormsFocuses.FolderInformation : Return "FolderInformation"
            Case Helper.MyFormsFocuses.MacrosEditor : Return "MacrosEditor"
            Case Helper.MyFormsFocuses.StartManager : Return "StartManager"
            Case Helper.MyFormsFocuses.Synchronizer : Return "Synchronizer"
            Case Helper.MyFormsFocuses.FTPClient : Return "FTPClient"
            Case Helper.MyFormsFocuses.FTPSites : Return "FTPSites"
            Case Helper.MyFormsFocuses.GeneralOptions : Return "GenOptions"
            Case Helper.MyFormsFocuses.LinkValidator : Return "LinkValidator"
            Case Helper.MyFormsFocuses.CDDVDWriter : Return "CDDVDWriter"
            Case Helper.MyFormsFocuses.MainPictureView : Return "PicViewer"
            Case Helper.MyFormsFocuses.TextEditor : Return "TextEditor"
            Case Helper.MyFormsFocuses.FileSearcher : Return "FileSearcher"
            Case Helper.MyFormsFocuses.LinkEditor : Return "LinkEditor"
            Case Helper.MyFormsFocuses.DictionariesManager : Return "DictionariesManager"
            Case Helper.MyFormsFocuses.ArchiverOptions : Return "ArchiverOptions"
            Case Helper.MyFormsFocuses.Renamer : Return "Renamer"
            Case Helper.MyFormsFocuses.CopyMoveTo : Return "CopyMoveTo"
            Case Helper.MyFormsFocuses.WindowsExplorer : Return "WindowsExplorer"
            Case Helper.MyFormsFocuses.WindowsManager : Return "WindowsManager"
            Case Helper.MyFormsFocuses.DailyScheduler : Return "DailyScheduler"
            Case Helper.MyFormsFocuses.PlaylistManager : Return "PlaylistManager"
            Case Helper.MyFormsFocuses.PlaybackScheduler : Return "SimpleScheduler"
            Case Helper.MyFormsFocuses.Bookmarks : Return "BookScheduler"
            Case Helper.MyFormsFocuses.MediaPlayer : Return "MediaPlayer"
            Case Helper.MyFormsFocuses.VideoPlayer : Return "VideoPlayer"
            Case Helper.MyFormsFocuses.StatisticsPlayback : Return "Statistics"
            Case Helper.MyFormsFocuses.WeeklyScheduler : Return "WeeklyScheduler"
            Case Helper.MyFormsFocuses.FullScreen : Return "FullScreen"
            Case Helper.MyFormsFocuses.SmallPlayer : Return "SmallPlayer"
            Case Helper.MyFormsFocuses.DirectCreator : Return "DirectCreator"
            Case Helper.MyFormsFocuses.Cddb : Return "CDDB"
            Case Helper.MyFormsFocuses.RadioStation : Return "RadioStations"
            Case Helper.MyFormsFocuses.LyricsEditor : Return "LyricsEditor"
            Case Helper.MyFormsFocuses.AudioEditor : Return "AudioEditor"
            Case Helper.MyFormsFocuses.CDGrabber : Return "CDGrabber"
            Case Helper.MyFormsFocuses.Recorder : Return "Recorder"
            Case Helper.MyFormsFocuses.VisualEditor : Return "VisualEditor"
            Case Helper.MyFormsFocuses.Predictions : Return "Predictions"
            Case Helper.MyFormsFocuses.Tagger : Return "Tagger"
            Case Helper.MyFormsFocuses.CDCataloger : Return "CDCatalog"
            Case Helper.MyFormsFocuses.PhotoAlbums : Return "PhotoAlbums"
            Case Helper.MyFormsFocuses.PlaylistDatabase : Return "PlaylistDatabase"
            Case Helper.MyFormsFocuses.MediaLibrary : Return "MediaLibrary"
            Case Helper.MyFormsFocuses.MediaScanner : Return "MediaScan"
            Case Helper.MyFormsFocuses.MathSystemsEditor : Return "MathSystemsEditor"
            Case Helper.MyFormsFocuses.CreateTickets : Return "CreateTickets"
            Case Helper.MyFormsFocuses.ManageMyTickets : Return "ManageMyTickets"
            Case Helper.MyFormsFocuses.MathematicalSystems : Return "MathematicalSystems"
            Case Helper.MyFormsFocuses.SystemPerformance : Return "SystemPerformance"
            Case Helper.MyFormsFocuses.GetDrawingsOnline : Return "GetDrawingsOnline"
            Case Helper.MyFormsFocuses.HistorySearch : Return "HistorySearch"
            Case Helper.MyFormsFocuses.LicenseStatus : Return "LicenseStatus"
            Case Helper.MyFormsFocuses.PlaylistConventer : Return "PlaylistConverter"
            Case Helper.MyFormsFocuses.EasyPlaylistEditor : Return "EasyEditor"
            Case Helper.MyFormsFocuses.PlaylistConverterWizard : Return "PlaylistConverterWizard"
            Case Helper.MyFormsFocuses.PlaylistDatabaseWizard : Return "PlaylistDatabaseWizard"
            Case Helper.MyFormsFocuses.PlaylisterWizard : Return "PlaylisterWizard"
        End Select
    End Function

End Class
