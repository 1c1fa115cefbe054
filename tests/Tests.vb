''' <summary>
''' The jobs of SEVGA, each started as Main starts it (a new Form1, shown so that its Load runs), on the
''' device stand-in that `bash run test` loads (stubs/coredll.c). Each test has its own registry file and
''' record of soft resets, and removes the files it makes in /windows.
''' </summary>
Public Class Jobs
    Implements IDisposable

    ''' <summary>
    ''' The DisplayMode section with VGAMode 1 (Mode1) or 0 (Mode0); Device appends it as the last
    ''' item, so an empty string omits the key entirely and a bare header leaves the key without a
    ''' value.
    ''' </summary>
    Private Const Mode1 As String = "[HKCU\ControlPanel\DisplayMode]" & vbLf & "VGAMode=dword:1"
    Private Const Mode0 As String = "[HKCU\ControlPanel\DisplayMode]" & vbLf & "VGAMode=dword:0"
    ''' <summary>
    ''' This is the exact content the resets file must hold after one soft reset, so a test that
    ''' resets twice, or not at all, fails the comparison.
    ''' </summary>
    Private Const Reset As String = "KernelIoControl 0x0101003c" & vbLf
    ''' <summary>
    ''' These are 18 names, so index 17 is the last, welcomehead.96.gif. Dispose deletes each one
    ''' both plain and with a "!" prefix.
    ''' </summary>
    Private Shared ReadOnly Files As String() = {"arrow2.96.gif", "browsres.96.dll", "complete.96.gif", "coreres.96.dll",
        "exappres.96.dll", "miscres.96.dll", "msim.96.dll", "msimes.96.dll", "officeres.96.dll", "outres.96.dll", "pegcards.96.dll",
        "shellres.96.dll", "stylus2.96.gif", "stylushead.96.gif", "syncres.96.dll", "tapres.96.dll", "tshres.96.dll", "welcomehead.96.gif"}

    ''' <summary>
    ''' xUnit builds a new Jobs for each test, so every test gets fresh temporary files.
    ''' </summary>
    Private ReadOnly Reg As String = Path.GetTempFileName()
    Private ReadOnly Resets As String = Path.GetTempFileName()
    ''' <summary>
    ''' This is read at construction, before any test creates /windows, so Dispose removes the
    ''' directory only if it did not exist beforehand.
    ''' </summary>
    Private ReadOnly MadeWindows As Boolean = Not Directory.Exists("/windows")
    Private Form As Form1

    Public Sub New()
        ' Environment variables pass these paths to the code under test, and also to the processes
        ' RunAlone starts, which inherit this environment.
        Environment.SetEnvironmentVariable("SEVGA_REGISTRY", Reg)
        Environment.SetEnvironmentVariable("SEVGA_RESETS", Resets)
        ' This is the default device for tests that never call Device: 192 pixels, VGAMode 1,
        ' Today DPI 192.
        Device(192, Mode1, 192)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Form IsNot Nothing Then Form.Dispose()
        ' DoEvents processes messages still pending from the disposed form before its files are
        ' removed.
        Application.DoEvents()
        File.Delete(Reg)
        File.Delete(Resets)
        For Each name In Files
            File.Delete("/windows/" & name)
            File.Delete("/windows/!" & name)
        Next
        If MadeWindows AndAlso Directory.Exists("/windows") Then Directory.Delete("/windows")
    End Sub

    ''' <summary>Writes the stand-in's registry: both LogicalPixels, the DisplayMode key and the Today DPI.</summary>
    Private Sub Device(pixels As Integer, mode As String, today As Integer, Optional lcid As Integer = 1033)
        ' Each line is a section header or name=dword:value. The same pixels value is written for
        ' both X and Y, and mode comes last so it can be a whole section or nothing.
        File.WriteAllText(Reg, String.Join(vbLf, "[HKLM\Drivers\Display\GPE]", "LogicalPixelsX=dword:" & pixels, "LogicalPixelsY=dword:" & pixels,
            "[HKLM\SOFTWARE\Microsoft\International]", "LCID=dword:" & lcid, "[HKCU\Software\Microsoft\Today]", "DPI=dword:" & today, mode))
    End Sub

    ''' <summary>Runs action, answering the box it opens with result; gives the box's title and text, or Nothing.</summary>
    Private Function Answer(action As Action, result As DialogResult) As String
        ' box stays Nothing until the first form other than Form1 appears. Once it is set, later
        ' ticks return early, so only one box is ever answered.
        Dim box As String = Nothing
        ' Tick is raised from the message loop, which keeps running while the action shows a modal
        ' box, so the handler can answer the box from inside that loop.
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(open) TypeOf open IsNot Form1)
                    If f Is Nothing OrElse box IsNot Nothing Then Return
                    ' The title and the box's non-public msgbox_text field are joined with "|",
                    ' for example "About|…".
                    box = f.Text & "|" & CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                    ' Setting DialogResult closes the modal box and returns result to the code
                    ' that opened it.
                    f.DialogResult = result
                End Sub
            timer.Start()
            action()
        End Using
        Return box
    End Function

    Private Sub Start()
        Form = New Form1
        ' Load must open no box, otherwise Answer returns its text and the assertion fails.
        Assert.Null(Answer(AddressOf Form.Show, DialogResult.OK))
    End Sub

    Private Function Buttons() As RadioButton()
        ' The Apply tests index into this order: 0 qvga, 1 vga, 2 vga2, 3 hoy_qvga, 4 hoy_vga.
        Return {Form.op_qvga, Form.op_vga, Form.op_vga2, Form.op_hoy_qvga, Form.op_hoy_vga}
    End Function

    Private Function Checked() As String
        ' This gives one character per button in Buttons order, for example "OXOOX" when op_vga
        ' and op_hoy_vga are checked.
        Return String.Concat(From b In Buttons() Select If(b.Checked, "X", "O"))
    End Function

    ''' <summary>LogicalPixelsX, LogicalPixelsY, VGAMode and Today DPI, as the program's Registry reads them.</summary>
    Private Function Written() As String
        ' The result takes the form "96,96,1,48"; these values are read back through the program's
        ' own Registry, not by parsing the file.
        Return String.Join(",", Registry.GetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsX"),
            Registry.GetInt(Registry.RootKey.LocalMachine, "Drivers\Display\GPE", "LogicalPixelsY"),
            Registry.GetInt(Registry.RootKey.CurrentUser, "ControlPanel\DisplayMode", "VGAMode"),
            Registry.GetInt(Registry.RootKey.CurrentUser, "Software\Microsoft\Today", "DPI"))
    End Function

    ''' <summary>Runs SEVGA.exe as its own process, on this stand-in (without its OS version when preload is
    ''' False), and does what xdotool is told in its first window of that title; gives whether that was done and
    ''' the program ended.</summary>
    Private Function RunAlone(title As String, preload As Boolean, xdotool As String) As Boolean
        ' UseShellExecute must be False so the edited EnvironmentVariables are applied to the
        ' child.
        Dim info As New ProcessStartInfo("mono", GetType(Form1).Assembly.Location) With {.UseShellExecute = False}
        ' The child otherwise inherits LD_PRELOAD together with the SEVGA_ variables; removing it
        ' runs the program without that preloaded library.
        If Not preload Then info.EnvironmentVariables.Remove("LD_PRELOAD")
        Using program = Process.Start(info)
            ' --sync waits until a visible window of the child's pid has exactly this title. The
            ' chained commands then act on it as %1.
            Using xdo = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --pid " & program.Id & " --name ^" & title & "$ " & xdotool) With {.UseShellExecute = False})
                ' AndAlso short-circuits, so the program is waited on only after xdotool exits
                ' with code 0 within 30 s. Any timeout yields False.
                Dim ended = xdo.WaitForExit(30000) AndAlso xdo.ExitCode = 0 AndAlso program.WaitForExit(20000)
                If Not xdo.HasExited Then xdo.Kill()
                ' Any process still running is killed so a hung run does not outlive the test.
                If Not program.HasExited Then program.Kill()
                Return ended
            End Using
        End Using
    End Function

    ''' <summary>
    ''' In the rows, 96/Mode1/48 checks vga2 and hoy_qvga, while 120 pixels matches no option and
    ''' leaves all five unchecked.
    ''' </summary>
    <Theory>
    <InlineData(192, Mode1, 192, "OXOOX")>
    <InlineData(96, Mode1, 48, "OOXXO")>
    <InlineData(96, Mode0, 96, "XOOXO")>
    <InlineData(120, Mode1, 192, "OOOOO")>
    Public Sub Start_ChecksTheDeviceSettings(pixels As Integer, mode As String, today As Integer, expected As String)
        Device(pixels, mode, today)
        Start()
        Assert.Equal(expected, Checked())
        Assert.True(Form.op_qvga.Visible)
        Assert.False(Form.btn_aplicar.Enabled)
    End Sub

    ''' <summary>
    ''' A header without a value gets VGAMode=dword:0 written, shows qvga and checks "XOOXO". With
    ''' no section, nothing is written, qvga is hidden and "OOXOX" is checked.
    ''' </summary>
    <Theory>
    <InlineData("[HKCU\ControlPanel\DisplayMode]", True)>
    <InlineData("", False)>
    Public Sub Start_ProbesAMissingVGAMode(mode As String, qvga As Boolean)
        Device(96, mode, 96)
        Start()
        Assert.Equal(qvga, Form.op_qvga.Visible)
        Assert.Equal(qvga, File.ReadAllText(Reg).Contains("VGAMode=dword:0"))
        Assert.Equal(If(qvga, "XOOXO", "OOXOX"), Checked())
    End Sub

    <Theory>
    <InlineData(1033, "Select resolution:", "Real VGA!", "Exit", "In order to apply the changes a soft reset should be done." & vbCr & "Are you sure?")>
    <InlineData(3082, "Elige resolución:", "¡VGA real!", "Salir", "Para aplicar los cambios debe hacerse un soft reset." & vbCr & "¿Estas seguro?")>
    Public Sub Start_SpeaksTheDeviceLanguage(lcid As Integer, choose As String, realVga As String, exitMenu As String, confirm As String)
        Device(192, Mode1, 192, lcid)
        Start()
        Assert.Equal({choose, realVga, exitMenu}, {Form.lbl_escoge.Text, Form.op_vga2.Text, Form.menu_general.Text})
        ' Choosing qvga changes the selection, which enables apply. Cancel then only reads the
        ' confirmation, whose two lines are joined by vbCr.
        Form.op_qvga.PerformClick()
        Assert.Equal("SEVGA|" & confirm, Answer(AddressOf Form.btn_aplicar.PerformClick, DialogResult.Cancel))
    End Sub

    ''' <summary>
    ''' Each row must end the process by pressing Return in the window titled SEVGA. The rows use
    ''' pixels 0, a locale other than the two above, or no preload.
    ''' </summary>
    <Theory>
    <InlineData(192, 1033, False)>
    <InlineData(0, 1033, True)>
    <InlineData(192, 1036, True)>
    Public Sub Start_RefusesAnotherDevice(pixels As Integer, lcid As Integer, preload As Boolean)
        Device(pixels, Mode1, 192, lcid)
        Assert.True(RunAlone("SEVGA", preload, "windowfocus --sync %1 key Return"))
    End Sub

    <Fact>
    Public Sub Apply_IsEnabledOnlyWhileTheSelectionChanged()
        Start()
        Form.op_qvga.PerformClick()
        Assert.True(Form.btn_aplicar.Enabled)
        ' With the default device op_vga is checked at start, so going back to it restores the
        ' original selection and apply turns off again.
        Form.op_vga.PerformClick()
        Assert.False(Form.btn_aplicar.Enabled)
    End Sub

    ''' <summary>
    ''' The device starts at 120/Mode0/120. For example, row (2,3) picks vga2 with hoy_qvga and
    ''' writes "96,96,1,48", while today -1 leaves the Today DPI at 120.
    ''' </summary>
    <Theory>
    <InlineData(0, 4, "96,96,0,192")>
    <InlineData(0, 3, "96,96,0,96")>
    <InlineData(2, 4, "96,96,1,96")>
    <InlineData(2, 3, "96,96,1,48")>
    <InlineData(1, 4, "192,192,1,192")>
    <InlineData(1, 3, "192,192,1,96")>
    <InlineData(2, -1, "96,96,1,120")>
    Public Sub Apply_WritesTheChoiceAndResets(mode As Integer, today As Integer, expected As String)
        Device(120, Mode0, 120)
        Start()
        Buttons()(mode).PerformClick()
        If today >= 0 Then Buttons()(today).PerformClick()
        Assert.NotNull(Answer(AddressOf Form.btn_aplicar.PerformClick, DialogResult.OK))
        Assert.Equal(expected, Written())
        Assert.Equal(Reset, File.ReadAllText(Resets))
    End Sub

    <Fact>
    Public Sub Apply_CancelWritesNothing()
        Device(120, Mode0, 120)
        Start()
        Dim before = File.ReadAllText(Reg)
        Form.op_vga.PerformClick()
        Form.op_hoy_vga.PerformClick()
        Assert.NotNull(Answer(AddressOf Form.btn_aplicar.PerformClick, DialogResult.Cancel))
        ' Cancel must leave the registry file byte-identical and the resets file empty.
        Assert.Equal(before, File.ReadAllText(Reg))
        Assert.Equal("", File.ReadAllText(Resets))
    End Sub

    <Theory>
    <InlineData(DialogResult.OK, 0)>
    <InlineData(DialogResult.OK, 17)>
    <InlineData(DialogResult.Cancel, 0)>
    Public Sub PrepareUninstall_RenamesTheFilesAndResets(result As DialogResult, missing As Integer)
        Directory.CreateDirectory("/windows")
        ' Index 0 drops arrow2.96.gif and index 17 drops welcomehead.96.gif, so every row runs
        ' with exactly one file absent.
        Dim present = Files.Where(Function(name, i) i <> missing)
        For Each name In present
            File.WriteAllText("/windows/" & name, name)
        Next
        Start()
        Assert.NotNull(Answer(AddressOf Form.menu_desinstala.PerformClick, result))
        Dim ok = result = DialogResult.OK
        ' OK leaves only the "!" name of each present file, and Cancel leaves only the plain name.
        Assert.All(present, Sub(name) Assert.Equal({Not ok, ok}, {File.Exists("/windows/" & name), File.Exists("/windows/!" & name)}))
        Assert.Equal(If(ok, Reset, ""), File.ReadAllText(Resets))
    End Sub

    <Fact>
    Public Sub Start_CancelsAPreparedUninstall()
        Directory.CreateDirectory("/windows")
        For Each name In Files
            File.WriteAllText("/windows/!" & name, name)
        Next
        Start()
        ' Load renames every "!" file back to its plain name.
        Assert.All(Files, Sub(name) Assert.Equal({True, False}, {File.Exists("/windows/" & name), File.Exists("/windows/!" & name)}))
    End Sub

    <Fact>
    Public Sub About_ShowsTheVersionAndCopyright()
        Start()
        Assert.Equal("About|SE_VGA v1.0(DEMO)" & vbCr & vbCr & "© 2004 by Jordan Vale", Answer(AddressOf Form.menu_acerca.PerformClick, DialogResult.OK))
    End Sub

    <Fact>
    Public Sub Exit_EndsTheProgram()
        ' The pointer first moves to 100,100, then presses and releases at 15,10 inside the
        ' window. The test passes only if that click ends the process.
        Assert.True(RunAlone("SE_VGA", True, "windowraise %1 sleep 1 mousemove --window %1 100 100 sleep 0.3 mousemove --window %1 15 10 sleep 0.3 mousedown 1 sleep 0.2 mouseup 1"))
    End Sub

    <Fact>
    Public Sub Registry_HelpersCreateSetAndGet()
        ' This appends an HKLM key holding an sz value to the file written by the constructor.
        File.AppendAllText(Reg, vbLf & "[HKLM\Ident]" & vbLf & "Name=sz:Pocket PC" & vbLf)
        Registry.CreateKey(Registry.RootKey.CurrentUser, "Software\SEVGA")
        Registry.SetInt(Registry.RootKey.CurrentUser, "Software\SEVGA", "Count", 7)
        Registry.SetInt(Registry.RootKey.CurrentUser, "Software\Missing", "Count", 7)
        Assert.Equal(7, Registry.GetInt(Registry.RootKey.CurrentUser, "Software\SEVGA", "Count"))
        ' SetInt on a key that was never created stores nothing. GetInt returns 0 for both a
        ' missing key and a missing value.
        Assert.Equal(0, Registry.GetInt(Registry.RootKey.CurrentUser, "Software\Missing", "Count"))
        Assert.Equal(0, Registry.GetInt(Registry.RootKey.CurrentUser, "Software\SEVGA", "Other"))
        Assert.Equal("Pocket PC", Registry.GetString(Registry.RootKey.LocalMachine, "Ident", "Name"))
    End Sub
End Class
