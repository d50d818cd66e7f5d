' ===============================================================================
'  File:    Form1Tests.vb
'  Purposes:
'
'  - runs Form1's jobs against the stand-in of stubs/, which must be loaded
'    (see README.md): finding the board, dimming a lamp, the board's removal
'    and closing the form
' ===============================================================================

Public Class Form1Tests

    Private Const Board As String = "04CC:0801"
    Private Const Mouse As String = "046D:C077"
    ' Paths as the stand-in makes them from the IDs.
    Private Const BoardPath As String = "\\?\hid#vid_04cc&pid_0801#0"
    Private Const MousePath As String = "\\?\hid#vid_046d&pid_c077#0"

    Private Log As String

    ''' <summary>
    ''' Attaches the listed HIDs, starts a new stand-in log and opens the form as the program does.
    ''' </summary>
    Private Function Open(ByVal devices As String) As Form1
        Attach(devices)
        Log = Path.GetTempFileName()
        Environment.SetEnvironmentVariable("DMX_STUB_LOG", Log)
        Dim Form As New Form1
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Private Sub Attach(ByVal devices As String)
        Environment.SetEnvironmentVariable("DMX_HID_DEVICES", devices)
    End Sub

    Private Function LogLines() As String()
        Return File.ReadAllLines(Log)
    End Function

    ''' <summary>
    ''' Checks that each handle that the stand-in opened is closed once, and returns how many.
    ''' </summary>
    Private Function AssertHandlesClosed() As Integer
        Dim Lines() As String = LogLines()
        Dim Opened As Integer = 0
        For Each Line As String In Lines
            If Line.StartsWith("CreateFile ") Then
                Dim Handle As String = Line.Substring(Line.LastIndexOf(" ") + 1)
                Assert.Single(Lines, Function(Closed) Closed.StartsWith("CloseHandle " & Handle & ","))
                Opened = Opened + 1
            End If
        Next
        Return Opened
    End Function

    ''' <summary>
    ''' Moves the scroll bar as a user's scroll ends: the value is set, then the Scroll event comes.
    ''' </summary>
    Private Sub ScrollTo(ByVal form As Form1, ByVal level As Integer)
        form.Lamp_Bar.Value = level
        GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic) _
            .Invoke(form.Lamp_Bar, New Object() {New ScrollEventArgs(ScrollEventType.EndScroll, level)})
    End Sub

    ''' <summary>
    ''' Sends WM_DEVICECHANGE with DBT_DEVICEREMOVECOMPLETE and a broadcast that names the path:
    ''' a DEV_BROADCAST_DEVICEINTERFACE (device type 5) unless another type is given.
    ''' </summary>
    Private Sub SendRemoval(ByVal form As Form1, ByVal devicePath As String, Optional ByVal deviceType As Integer = 5)
        Dim Name() As Byte = Text.Encoding.UTF8.GetBytes(devicePath & ChrW(0))
        Dim Broadcast As IntPtr = Marshal.AllocHGlobal(28 + Name.Length)
        Marshal.WriteInt32(Broadcast, 0, 28 + Name.Length)
        Marshal.WriteInt32(Broadcast, 4, deviceType)
        Marshal.Copy(Name, 0, New IntPtr(Broadcast.ToInt64 + 28), Name.Length)
        form.OnDeviceChange(Message.Create(form.Handle, &H219, New IntPtr(&H8004), Broadcast))
        Marshal.FreeHGlobal(Broadcast)
    End Sub

    Private Sub AssertStatus(ByVal form As Form1, ByVal text As String, ByVal color As Color)
        Assert.Equal(text, form.ToolStripStatusLabel1.Text)
        Assert.Equal(color, form.ToolStripStatusLabel1.ForeColor)
    End Sub

    <Fact>
    Public Sub StartsWithItsIconAndNoBoard()
        Dim Form As Form1 = Open("")
        Assert.Equal("LPC2141 -  DMX512 demo", Form.Text)
        Assert.Equal(New Size(16, 16), Form.Icon.Size)
        Assert.Equal("Lamp Dimming Control", Form.SpeedFrame.Text)
        AssertStatus(Form, "DMX512 demoboard not found !", Color.Red)
        Form.Close()
    End Sub

    <Fact>
    Public Sub FindsTheBoardAmongOtherHids()
        Dim Form As Form1 = Open(Mouse & " " & Board)
        AssertStatus(Form, "DMX512 demoboard found !", Color.Green)
        Form.Close()

        ' The other HID alone is opened, found to be no board and closed again.
        Form = Open(Mouse)
        AssertStatus(Form, "DMX512 demoboard not found !", Color.Red)
        Assert.StartsWith("CreateFile " & MousePath & " = ", LogLines()(0))
        AssertHandlesClosed()
        Form.Close()
    End Sub

    <Fact>
    Public Sub SendsTheLevelOfTheChosenLampToTheBoard()
        Dim Form As Form1 = Open(Board)
        Form.LampNr.Value = 437
        ScrollTo(Form, 200)
        Assert.Equal("200", Form.Lamp_Val.Text)
        Form.LampNr.Value = 512
        ScrollTo(Form, 255)
        Assert.Equal("255", Form.Lamp_Val.Text)
        Assert.Contains("DMX512 channel 437 = 200", LogLines())
        Assert.Contains("DMX512 channel 512 = 255", LogLines())
        Form.Close()
    End Sub

    <Fact>
    Public Sub WithoutTheBoardTheScrollBarOnlyShowsTheLevel()
        Dim Form As Form1 = Open("")
        ScrollTo(Form, 50)
        Assert.Equal("50", Form.Lamp_Val.Text)
        Assert.Empty(LogLines())
        Form.Close()
    End Sub

    <Fact>
    Public Sub NoticesTheBoardsRemovalAndFindsItAgain()
        Dim Form As Form1 = Open(Mouse & " " & Board)

        ' Another device, or a broadcast that is no device interface, changes nothing.
        SendRemoval(Form, MousePath)
        SendRemoval(Form, BoardPath, 2)
        AssertStatus(Form, "DMX512 demoboard found !", Color.Green)

        ' The path is compared ignoring case.
        Attach(Mouse)
        SendRemoval(Form, BoardPath.ToUpper())
        AssertStatus(Form, "DMX512 demoboard not found !", Color.Red)

        ' Plugged in again, the board is found by the timer.
        Attach(Mouse & " " & Board)
        Dim Waited As Integer = 0
        Do While Form.ToolStripStatusLabel1.ForeColor <> Color.Green And Waited < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(50)
            Waited = Waited + 50
        Loop
        AssertStatus(Form, "DMX512 demoboard found !", Color.Green)
        Form.Close()
    End Sub

    <Fact>
    Public Sub ClosingReleasesTheHandlesAndTheNotifications()
        Dim Form As Form1 = Open(Board)
        Form.Close()

        ' The probe, read and write handles, and the registration for notifications.
        Assert.Equal(3, AssertHandlesClosed())
        Dim Notification As String = Array.Find(LogLines(), Function(Line) Line.StartsWith("RegisterDeviceNotification ")).Split(" "c)(1)
        Assert.Contains("UnregisterDeviceNotification " & Notification, LogLines())
    End Sub

End Class
