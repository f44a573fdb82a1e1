Imports Microsoft.Win32
Imports Xunit
Imports Battery_Monitor

''' <summary>
''' 001 Battery Monitor. The charging screen and the exit begin behind the J2 check, with Form1
''' created directly.
''' </summary>
Public Class BatteryMonitorTests
    Public Sub New()
        Device.Reset()
    End Sub


    ''' <summary>
    ''' Calls the timer's handler directly instead of waiting for Timer1, then pumps messages so the
    ''' show, hide and repaint it asks for happen before the asserts.
    ''' </summary>
    Private Sub Tick(ByVal monitor As Form1)
        Device.Run(monitor, "Timer1_Tick", Nothing, Nothing)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Xlib calls that read a window's position and size; XOpenDisplay with a null name connects to
    ''' the display named in DISPLAY.
    ''' </summary>
    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XGetGeometry Lib "libX11.so.6" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef root As IntPtr, ByRef x As Integer, ByRef y As Integer, ByRef width As Integer, ByRef height As Integer, ByRef border As Integer, ByRef depth As Integer) As Integer

    ''' <summary>
    ''' Where the X window titled "Battery Monitor" stands on the screen.
    ''' </summary>
    Private Function Placement() As Rectangle
        Dim root As IntPtr, x, y, width, height, border, depth As Integer
        ' The window is found by its title through the program's own FindWindow declaration. Its
        ' geometry is read from X rather than from the form, to show where it really landed.
        XGetGeometry(XOpenDisplay(IntPtr.Zero), Form1.FindWindow(IntPtr.Zero, "Battery Monitor"), root, x, y, width, height, border, depth)
        Return New Rectangle(x, y, width, height)
    End Function

    ''' <summary>
    ''' The charge text keeps the number three characters wide: 87 shows as " 87 %" and 100 as "100
    ''' %".
    ''' </summary>
    Private Function Percent(ByVal monitor As Form1) As String
        Return Device.Field(monitor, "TextBox1").Text
    End Function

    <Fact>
    Public Sub MainEndsOnADeviceThatIsNotJ2()
        ' Prompts answers OK once its queue is empty, which covers the one message here; the
        ' rotation must stay at the seed's 0/1.
        Using answers As New Prompts()
            Form1.main()
            Assert.Equal(New String() {"This is not a J2 Product !!!"}, answers.Seen.ToArray())
        End Using
        Assert.Equal("0/1", Device.Rotation())
    End Sub

    <Fact>
    Public Sub ShowsTheChargeOnACAndHidesOnBattery()
        Device.SetPower(True, 87)
        Using answers As New Prompts(), running As New Running(New Form1)
            Dim monitor As Form1 = running.Form
            monitor.Show()
            ' About 200 ms of message pumping lets the load and the first reading run before
            ' anything is checked.
            For i As Integer = 1 To 20
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Next
            Assert.Equal(" 87 %", Percent(monitor))
            ' On AC the program forces rotation 90/15, raises the AC backlight from the 3 that
            ' Device.Reset writes to 5, and places a 272 by 480 window at the screen's corner.
            Assert.Equal("90/15", Device.Rotation())
            Assert.Equal(5, Device.ReadValue(Registry.CurrentUser, "controlpanel\backlight", "acbacklightlevel"))
            Assert.Equal(New Rectangle(0, 0, 272, 480), Placement())
            Assert.True(monitor.Visible)

            ' The rotation is saved once a plug-in: a later tick must not take the forced 90/15.
            Tick(monitor)
            Device.SetPower(False, 87)
            Tick(monitor)
            ' On battery the saved 0/1 comes back and the form hides; a tick on AC then shows it
            ' again and forces 90/15 anew.
            Assert.Equal("0/1", Device.Rotation())
            Assert.False(monitor.Visible)

            Device.SetPower(True, 100)
            Tick(monitor)
            Assert.Equal("100 %", Percent(monitor))
            Assert.Equal("90/15", Device.Rotation())
            Assert.True(monitor.Visible)
            Device.SetPower(False, 100)
            Tick(monitor)
            Assert.Equal("0/1", Device.Rotation())
            ' No message box appears through the whole plug, unplug, plug, unplug sequence.
            Assert.Empty(answers.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub TapOnThePercentAsksToExit()
        ' Answers No, then Yes. The first focus on the percent box must leave the timer running
        ' and the form alive; the second must restore rotation 0/1 and backlight 3 and dispose the
        ' form.
        Using answers As New Prompts(DialogResult.No, DialogResult.Yes), running As New Running(New Form1)
            Dim monitor As Form1 = running.Form
            monitor.Show()
            Application.DoEvents()
            Dim box As TextBox = Device.Field(monitor, "TextBox1")
            box.Focus()
            Application.DoEvents()
            Assert.Equal(New String() {"Exit Program ?"}, answers.Seen.ToArray())
            Assert.True(Device.Field(monitor, "Timer1").Enabled)
            Assert.False(monitor.IsDisposed)

            box.Focus()
            Application.DoEvents()
            Assert.Equal(2, answers.Seen.Count)
            Assert.Equal("0/1", Device.Rotation())
            Assert.Equal(3, Device.ReadValue(Registry.CurrentUser, "controlpanel\backlight", "acbacklightlevel"))
            Assert.True(monitor.IsDisposed)
        End Using
    End Sub

    ''' <summary>
    ''' Charges round down to a 5 % step: 87 gives 85, 4 gives 0 and 99 gives 95. 101 and -1 lie
    ''' outside 0 to 100, so lastimage keeps 50 and no picture is loaded, which the last assert
    ''' checks through the cleared image.
    ''' </summary>
    <Theory>
    <InlineData(0, 0)>
    <InlineData(4, 0)>
    <InlineData(5, 5)>
    <InlineData(87, 85)>
    <InlineData(99, 95)>
    <InlineData(100, 100)>
    <InlineData(101, 50)>
    <InlineData(-1, 50)>
    Public Sub PictureGoesBy5PercentStepsAndKeepsItOutsideTheRange(ByVal charge As Integer, ByVal picture As Integer)
        Using monitor As New Form1
            Device.Field(monitor, "PictureBox1").Image = Nothing
            ' Private fields are set by reflection. lastimage starts at 50 so a kept picture can
            ' be told from a changed one, and Remain is the charge that getimage reads.
            monitor.GetType().GetField("lastimage", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(monitor, 50)
            monitor.GetType().GetField("Remain", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(monitor, charge)
            Device.Run(monitor, "getimage")
            Assert.Equal(picture, Device.Field(monitor, "lastimage"))
            Assert.Equal(picture <> 50, Device.Field(monitor, "PictureBox1").Image IsNot Nothing)
        End Using
    End Sub
End Class
