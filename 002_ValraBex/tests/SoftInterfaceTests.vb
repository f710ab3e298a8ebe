Imports Microsoft.Win32

''' <summary>
''' Runs under Xvfb with two monitors, "Display 0" (1280x1024, primary) and "Display 1" (1024x768).
''' Settings go to a key of the tests' own, removed afterwards.
''' </summary>
Public Class SoftInterfaceTests
    Implements IDisposable

    Private ReadOnly Forms As New List(Of Form)

    Public Sub New()
        ' Reg builds every key under Software\<SoftName>, so all reads and writes land in this
        ' throwaway key.
        Helper.SoftName = "ValraBexTests"
        ' False means no error when the key is not there yet.
        Registry.CurrentUser.DeleteSubKeyTree("Software\ValraBexTests", False)
        ' Baseline: position saving on and a tabbed interface. Tests change these to reach other
        ' paths.
        SetReg("Options\WindowsModes", "WindowsPosition", "True")
        SetReg("Interface", "Tabbed", "True")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Forms.ForEach(Sub(F) F.Dispose())
        Registry.CurrentUser.DeleteSubKeyTree("Software\ValraBexTests", False)
    End Sub

    Private Shared Sub SetReg(ByVal Key As String, ByVal Name As String, ByVal Value As Object)
        ' Integers are stored as DWORD and everything else as strings. Passing the literal True
        ' ByRef drops the flag.
        Reg.SetValue(True, Key, Name, Value, If(TypeOf Value Is Integer, RegistryValueKind.DWord, RegistryValueKind.String))
    End Sub

    Private Shared Function GetReg(ByVal Key As String, ByVal Name As String) As Object
        ' Nothing is the default, so a missing value reads as Null.
        Return Reg.GetValue(True, Key, Name, Nothing)
    End Function

    Private Function ShownForm(ByVal Name As String, ByVal Bounds As Rectangle) As Form
        ' With a manual start position the form does not choose its own place. Bounds are set
        ' after Show, then messages are pumped.
        Dim F As New Form With {.Name = Name, .StartPosition = FormStartPosition.Manual}
        Forms.Add(F)
        F.Show()
        F.Bounds = Bounds
        Settle()
        Return F
    End Function

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal Name As IntPtr) As IntPtr
    Private Declare Function XGetWindowAttributes Lib "libX11.so.6" (ByVal Display As IntPtr, ByVal Window As IntPtr, ByVal Attributes As Byte()) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal Display As IntPtr) As Integer

    ''' <summary>
    ''' Whether the X server has the form's window and all its parents mapped: XWindowAttributes
    ''' (136 bytes on x86-64) holds map_state at offset 92, IsViewable being 2.
    ''' </summary>
    Private Shared Function OnScreen(ByVal F As Form) As Boolean
        Dim Display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim Attributes(135) As Byte
        ' The result is not checked. If the call fills nothing, the zeroed buffer reads map_state
        ' 0 and the form counts as not on screen.
        XGetWindowAttributes(Display, F.Handle, Attributes)
        ' The attributes are already copied into the managed buffer, so the display can close
        ' before they are read.
        XCloseDisplay(Display)
        Return BitConverter.ToInt32(Attributes, 92) = 2
    End Function

    Private Shared Sub Settle()
        ' About 150 ms of pumped messages, so moves, resizes and style changes take effect before
        ' the asserts.
        For I As Integer = 1 To 10
            Application.DoEvents()
            Threading.Thread.Sleep(15)
        Next
    End Sub

    <Fact>
    Public Sub Reg_ReportsMissingValuesThroughItsFlag()
        Dim Flag As Boolean = True
        Assert.Equal("fallback", Reg.GetValue(Flag, "Nowhere", "Nothing", "fallback"))
        Assert.False(Flag)
        ' Reset before the next call, since a success never sets the flag back.
        Flag = True
        Reg.SetValue(Flag, "Somewhere", "Width", 640, RegistryValueKind.DWord)
        ' A DWORD comes back as the Integer 640.
        Assert.Equal(640, Reg.GetValue(Flag, "Somewhere", "Width", 0))
        Assert.True(Flag)
        Assert.True(Reg.KeyExists(True, "Somewhere", Reg.ERegRoot.eRegRoot_HKeyCurrentUser))
        Assert.False(Reg.KeyExists(True, "Nowhere", Reg.ERegRoot.eRegRoot_HKeyCurrentUser))
    End Sub

    <Fact>
    Public Sub WinSetOut_ThenWinSetIn_RestoresStatePositionAndSize()
        ' The form's own flag, named after the form, under Options\WindowsModes.
        SetReg("Options\WindowsModes", "MediaPlayer", "True")
        SoftInterface.WinSetOut(ShownForm("MediaPlayer", New Rectangle(50, 60, 700, 500)), True)
        ' Saved under Windows\<form name>: state 0, then the bounds as set.
        Assert.Equal({0, 50, 60, 700, 500}, {"State", "Left", "Top", "Width", "Height"}.Select(Function(N) CInt(GetReg("Windows\MediaPlayer", N))))

        Dim Again As Form = ShownForm("MediaPlayer", New Rectangle(5, 5, 620, 410))
        ' A second form of the same name opens at 620x410 elsewhere. Restoring reports Maximized
        ' and brings back the saved bounds.
        Assert.Equal(FormWindowState.Maximized, SoftInterface.WinSetIn(Again, True))
        Assert.Equal(New Rectangle(50, 60, 700, 500), Again.Bounds)
    End Sub

    <Fact>
    Public Sub WinSetIn_FollowsFormFlagTabbedAndTheDialogList()
        SetReg("Windows\Tagger", "Left", 80)
        SetReg("Windows\GenOptions", "Left", 90)
        ' Neither its own flag nor an untabbed interface: no restore, reported minimized.
        Dim Tagger As Form = ShownForm("Tagger", New Rectangle(5, 5, 620, 410))
        Assert.Equal(FormWindowState.Minimized, SoftInterface.WinSetIn(Tagger, True))
        Assert.Equal(5, Tagger.Left)
        SetReg("Interface", "Tabbed", "False")
        ' Untabbed, the stored Left 80 is applied and Maximized is reported.
        Assert.Equal(FormWindowState.Maximized, SoftInterface.WinSetIn(Tagger, True))
        Assert.Equal(80, Tagger.Left)
        ' Dialogs are always restored and open normal.
        Dim Dialog As Form = ShownForm("GenOptions", New Rectangle(5, 5, 620, 410))
        Assert.Equal(FormWindowState.Normal, SoftInterface.WinSetIn(Dialog, True))
        ' GenOptions gets its stored Left 90 even with Tabbed now False and no flag of its own.
        Assert.Equal(90, Dialog.Left)
        ' Saving runs for forms of a tabbed interface only, or with their own flag.
        SoftInterface.WinSetOut(Tagger, True)
        Assert.Null(GetReg("Windows\Tagger", "Width"))
    End Sub

    <Fact>
    Public Sub WindowPositions_LocationOnlyNoKeyAndSavingOff()
        SetReg("Windows\Renamer", "Left", 70)
        SetReg("Windows\Renamer", "Top", 75)
        SetReg("Windows\Renamer", "Width", 900)
        Dim F As Form = ShownForm("Renamer", New Rectangle(5, 5, 620, 410))
        ' Third argument False restores the location only, so the stored Width 900 is ignored and
        ' the size stays 620x410.
        SoftInterface.WindowPositions(F, True, False)
        Assert.Equal(New Rectangle(70, 75, 620, 410), F.Bounds)
        ' No key yet: the form goes to the origin, keeping its size.
        Dim Fresh As Form = ShownForm("Recorder", New Rectangle(5, 5, 620, 410))
        SoftInterface.WindowPositions(Fresh, True, True)
        Assert.Equal(New Rectangle(0, 0, 620, 410), Fresh.Bounds)
        ' Position saving off: a read puts the form at (1,1), a save writes nothing.
        SetReg("Options\WindowsModes", "WindowsPosition", "False")
        SoftInterface.WindowPositions(F, True, True)
        ' With saving off, restoring ignores the stored 70, 75.
        Assert.Equal(New Point(1, 1), F.Location)
        SoftInterface.WindowPositions(Fresh, False, True)
        ' Not even the key is created.
        Assert.False(Reg.KeyExists(True, "Windows\Recorder", Reg.ERegRoot.eRegRoot_HKeyCurrentUser))
    End Sub

    <Fact>
    Public Sub GetWindowSize_StoredSizeHeldInRange_OrHalfTheScreen()
        Dim F As Form = ShownForm("Statistics", New Rectangle(5, 5, 620, 410))
        ' Nothing stored gives half the 1280x1024 primary screen.
        Assert.Equal(New Size(640, 512), SoftInterface.GetWindowSize(F))
        SetReg("Windows\Statistics", "Width", 5000)
        SetReg("Windows\Statistics", "Height", 100)
        ' Width 5000 is held to the screen's 1280 and height 100 is raised to 400, as in
        ' Mathematic.InRange's example.
        Assert.Equal(New Size(1280, 400), SoftInterface.GetWindowSize(F))
    End Sub

    <Fact>
    Public Sub FormMonitor_FitsTheStoredBoundsToTheChosenMonitor()
        SetReg("Options\WindowsModes", "CDGrabberMonitor", "Display 1")
        SetReg("Windows\CDGrabber", "Left", 30)
        SetReg("Windows\CDGrabber", "Top", 40)
        SetReg("Windows\CDGrabber", "Width", 1200)
        SetReg("Windows\CDGrabber", "Height", 700)
        Dim F As Form = ShownForm("CDGrabber", New Rectangle(5, 5, 620, 410))
        SoftInterface.FormMonitor(F)
        ' Display 1 is 1024 wide, so Width 1200 shrinks to 1024. Height 700 fits under 768 and
        ' stays, as do Left and Top.
        Assert.Equal(New Rectangle(30, 40, 1024, 700), F.Bounds)
    End Sub

    <Fact>
    Public Sub WinFull_CoversTheChosenMonitorBorderlessAndTopmost()
        SetReg("Options\WindowsModes", "FullScreenMonitor", "Display 1")
        Dim F As Form = ShownForm("FullScreen", New Rectangle(5, 5, 620, 410))
        SoftInterface.WinFull(F)
        Settle()
        ' The form covers Display 1's full 1024x768, at the origin in these coordinates.
        Assert.Equal(New Rectangle(0, 0, 1024, 768), F.Bounds)
        Assert.Equal(FormBorderStyle.None, F.FormBorderStyle)
        ' OnScreen asks the X server itself, beyond the form's own Visible flag.
        Assert.True(F.TopMost AndAlso F.Visible AndAlso OnScreen(F))
        SetReg("Options\WindowsModes", "FullScreenMonitor", "Primary")
        SoftInterface.WinFull(F)
        Settle()
        ' Switching to Primary moves the same form onto the 1280x1024 screen.
        Assert.Equal(New Rectangle(0, 0, 1280, 1024), F.Bounds)
        Assert.True(OnScreen(F))

        Dim Other As Form = ShownForm("PicViewer", New Rectangle(1100, 900, 150, 100))
        SoftInterface.WinFullAnyWindows(Other)
        Settle()
        ' Starting near the primary screen's lower right corner, the form still ends up covering
        ' that whole screen.
        Assert.Equal(New Rectangle(0, 0, 1280, 1024), Other.Bounds)
        Assert.Equal(FormBorderStyle.None, Other.FormBorderStyle)
        Assert.True(Other.TopMost AndAlso OnScreen(Other))
    End Sub

    <Fact>
    Public Sub WinPos_AtTheCursorPlusOffsetOrAtCoordinates()
        Dim F As Form = ShownForm("SmallPlayer", New Rectangle(5, 5, 300, 200))
        Cursor.Position = New Point(200, 150)
        SoftInterface.WinPos(F, True, 10, 20, True)
        Settle()
        ' Cursor (200,150) plus offsets (10,20).
        Assert.Equal(New Point(210, 170), F.Location)
        SoftInterface.WinPos(F, True, 300, 310, False, False)
        Settle()
        ' The given coordinates are used and the size stays 300x200.
        Assert.Equal(New Rectangle(300, 310, 300, 200), F.Bounds)
    End Sub

    <Fact>
    Public Sub Captions_FromASectionByPosition_ThenFromTheLanguageFile()
        Dim File As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(File, "[Other]" & vbLf & "1=Wrong" & vbLf & "[Main]" & vbLf & "a=First" & vbLf & "; note" & vbLf & "b=Second" & vbLf)
        SoftInterface.PreprocessCustom(File, "Main")
        ' Positions count from 1 within [Main] only. The comment line is skipped, so "b" is
        ' position 2, and [Other] is never read.
        Assert.Equal("Second", SoftInterface.GetCaption("Example", "2", "def"))
        ' With no position, the default comes back untouched, spaces included.
        Assert.Equal(" def ", SoftInterface.GetCaption("Example", "", " def "))
        ' A position past the last value gives the default.
        Assert.Equal("def", SoftInterface.GetCaption("Example", "9", "def"))
        ' Released, captions come from Lang\en\Interface.dat by section and key.
        SoftInterface.Release()
        Assert.Equal("Window placement example", SoftInterface.GetCaption("Example", "Title", "def"))
        ' Here the default comes back trimmed.
        Assert.Equal("def", SoftInterface.GetCaption("Example", "Missing", " def "))
        ' A section that is not there leaves the language file in use.
        SoftInterface.PreprocessCustom(File, "Absent")
        Assert.Equal("Window placement example", SoftInterface.GetCaption("Example", "Title", "def"))
        SoftInterface.Preprocess("Interface.dat", "Example")
        ' Position 1 is read from Interface.dat's Example section, whatever section the call
        ' names.
        Assert.Equal("Window placement example", SoftInterface.GetCaption("Anything", "1", "def"))
        SoftInterface.Release()
        IO.File.Delete(File)
    End Sub

    <Fact>
    Public Sub CheckCaptionSyntax_DoublesLoneAmpersands()
        Assert.Equal("Tom && Jerry", SoftInterface.CheckCaptionSyntax("Tom & Jerry"))
        ' The result is also left in the shared Declarations.Tempstring.
        Assert.Equal("Tom && Jerry", Declarations.Tempstring)
        ' A caption that already holds && is returned as it is, its single & included.
        Assert.Equal("A && B & C", SoftInterface.CheckCaptionSyntax("A && B & C"))
        Assert.Equal("Plain", SoftInterface.CheckCaptionSyntax("Plain"))
    End Sub

    <Fact>
    Public Sub FormNamesAndFocuses_RoundTrip()
        For Each Focus As Helper.MyFormsFocuses In [Enum].GetValues(GetType(Helper.MyFormsFocuses))
            If Focus = Helper.MyFormsFocuses.Alone Then Continue For
            ' Every focus but Alone maps to a form name and back to itself.
            Assert.Equal(Focus, SoftInterface.AsgFormaToFocuses(SoftInterface.AsgFormaToName(Focus)))
        Next
        ' "options" also maps to GeneralOptions.
        Assert.Equal(Helper.MyFormsFocuses.GeneralOptions, SoftInterface.AsgFormaToFocuses("options"))
        Assert.Equal(Helper.MyFormsFocuses.Alone, SoftInterface.AsgFormaToFocuses("NoSuchForm"))
        ' Alone has no form name.
        Assert.Null(SoftInterface.AsgFormaToName(Helper.MyFormsFocuses.Alone))
    End Sub
End Class
