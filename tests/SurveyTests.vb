Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' 004 Handheld Survey.
''' </summary>
Public Class SurveyTests
    Private ReadOnly program As Reflection.Assembly = GetType(SmartDeviceProject1.DataGridCustomColumns.DataGridCustomTextBoxColumn).Assembly

    ''' <summary>
    ''' Each test gets a new instance, so each starts from a reset Device with three access points;
    ''' tests that need others call SetRadio before making the form.
    ''' </summary>
    Public Sub New()
        Device.Reset()
        ' Each entry is channel, signal, authentication, privacy and name: this first one becomes
        ' the row POS, WPA2, -45db, channel 6.
        Device.SetRadio("adapter GSPI86861", "associated POS",
                        "ap 6 -45 WPA2psk Wpa2Psk POS",
                        "ap 11 -72 WPApsk Enabled POS",
                        "ap 1 -85 Open Disabled Guest")
    End Sub

    Private Function NewSurvey() As Running
        ' DoEvents handles the messages queued by Show before the form is returned, since the
        ' tests read its tables straight away.
        Dim survey As New Running(Activator.CreateInstance(program.GetType("SmartDeviceProject1.Form1")))
        survey.Form.Show()
        Application.DoEvents()
        Return survey
    End Function

    Private Function Rows(ByVal survey As Form, ByVal table As String) As String()
        Dim lines As New List(Of String)
        ' Walks the DefaultView rather than the table's rows, so a sort set on the view is what
        ' the sort test sees; cells are joined with "|".
        For Each row As DataRowView In CType(Device.Field(survey, table), DataTable).DefaultView
            lines.Add(String.Join("|", row.Row.ItemArray.Select(Function(cell) CStr(cell))))
        Next
        Return lines.ToArray()
    End Function


    <Fact>
    Public Sub StartsOnlyWhenTheNetworkIsConfigured()
        Device.WriteValue(Registry.LocalMachine, "software\NORVORA", "launch", 0)
        Using answers As New Prompts()
            Device.Run(program.GetType("SmartDeviceProject1.Form1"), "main")
            Assert.Equal(New String() {"Wireless network not configured" & vbCrLf & "Program will exit"}, answers.Seen.ToArray())
        End Using
        Assert.Equal("0/1", Device.Rotation())
        Device.WriteValue(Registry.LocalMachine, "software\NORVORA", "launch", 1)
        Dim seen As New List(Of String)
        ' closedAt is the tick at which the survey was closed, and ender is added only if the
        ' program outlives its window.
        Dim ticks As Integer = 0, closedAt As Integer = 0, stillRunning As Boolean = False, ender As New LoopEnder
        Using closer As New Timer
            closer.Interval = 50
            ' A WinForms Timer ticks only while its thread pumps messages, so this handler runs
            ' inside the program's own message loop while main blocks the test.
            AddHandler closer.Tick,
                Sub()
                    Dim forms() As Form = Application.OpenForms.Cast(Of Form)().ToArray()
                    Dim splash As Form = forms.FirstOrDefault(Function(open) open.GetType().Name = "Form2")
                    ' Recorded on every tick the splash is visible, so its "Initializing . . ."
                    ' text must be caught at least once.
                    If splash IsNot Nothing AndAlso splash.Visible Then seen.Add(CType(Device.Field(splash, "Label1"), Label).Text)
                    ' Once the first scan is done the splash is gone (after five seconds in any case):
                    ' the user opens Networked Computers and closes the survey during the sweep.
                    ticks += 1
                    ' A program still running long after the sweep would have ended is stopped here.
                    If closedAt > 0 AndAlso ticks = closedAt + 300 Then
                        stillRunning = True
                        ' From here LoopEnder throws on the next message, ending the run with an
                        ' error instead of a hang.
                        Application.AddMessageFilter(ender)
                    End If
                    For Each open As Form In forms
                        ' The title must match exactly, two spaces included; ticks > 100 is the
                        ' five seconds after which the splash stops holding the test back.
                        If open.Text = "Handheld Survey  v0.3" AndAlso open.Visible AndAlso (splash Is Nothing OrElse Not splash.Visible OrElse ticks > 100) Then
                            Dim tabs As TabControl = Device.Field(open, "TabControl1")
                            If tabs.SelectedIndex <> 3 Then
                                ' BeginInvoke queues the tab change rather than making it inside
                                ' this tick, so the tab's handling runs later from the message
                                ' loop.
                                open.BeginInvoke(New MethodInvoker(Sub() tabs.SelectedIndex = 3))
                            ElseIf Rows(open, "networked").Length > 0 Then
                                seen.Add(Device.Rotation())
                                open.Close()
                                closedAt = ticks
                            End If
                        End If
                    Next
                End Sub
            closer.Start()
            Try
                Device.Run(program.GetType("SmartDeviceProject1.Form1"), "main")
            Finally
                Application.RemoveMessageFilter(ender)
            End Try
        End Using
        Assert.NotEqual(0, closedAt)
        Assert.False(stillRunning)
        Assert.Contains("Initializing . . .", seen)
        ' The last value seen was taken with the survey open; after exit, Rotation must be back at
        ' "0/1".
        Assert.Equal("0/134217733", seen.Last())
        Assert.Equal("0/1", Device.Rotation())
    End Sub

    <Fact>
    Public Sub ListsTheNearbyAccessPointsAndUpdatesTheirSignal()
        Using running As Running = NewSurvey()
            Dim survey As Form = running.Form
            ' The WPApsk entry with privacy Enabled shows as WEP.
            Assert.Equal(New String() {
                "POS|WPA2|Excellent" & Space(7) & "-45db|6",
                "POS|WEP|Low" & Space(13) & "-72db|11",
                "Guest|Disabled|Very Low" & Space(6) & "-85db|1"}, Rows(survey, "survey"))
            ' Every row shows on the grid, none under a scroll bar, and the changed cell is drawn anew.
            Dim grid As DataGrid = Device.Field(survey, "DataGrid1")
            Assert.DoesNotContain(grid.Controls.Cast(Of Control)(), Function(bar) TypeOf bar Is HScrollBar AndAlso bar.Visible)
            Dim redrawn As Integer = 0
            AddHandler grid.Invalidated, Sub() redrawn += 1
            ' Only channel 11 changes, from -72 to -62, and its label is expected to move from Low
            ' to Good.
            Device.SetRadio("adapter GSPI86861", "ap 6 -45 WPA2psk Wpa2Psk POS", "ap 11 -62 WPApsk Enabled POS", "ap 1 -85 Open Disabled Guest")
            ' Calling the handler directly means the test does not wait on the timer.
            Device.Run(survey, "Timer1_Tick", Nothing, Nothing)
            Device.Run(survey, "Timer1_Tick", Nothing, Nothing)
            Assert.Equal(New String() {
                "POS|WPA2|Excellent" & Space(7) & "-45db|6",
                "POS|WEP|Good" & Space(12) & "-62db|11",
                "Guest|Disabled|Very Low" & Space(6) & "-85db|1"}, Rows(survey, "survey"))
            Assert.True(CType(Device.Field(survey, "Timer1"), Timer).Enabled)
            Assert.NotEqual(0, redrawn)
        End Using
    End Sub

    <Fact>
    Public Sub EncryptionLabelsFollowAuthenticationThenPrivacyAndAreEmptyOtherwise()
        Device.SetRadio("adapter GSPI86861",
                        "ap 1 -45 WPA UnknownEncryption A", "ap 2 -45 Open Wpa B", "ap 3 -45 WPA2 Wpa2 C",
                        "ap 4 -45 Shared WpaPsk D", "ap 5 -45 WPAnone Wpa2Psk E", "ap 6 -45 WPAnopreauth Wpa F",
                        "ap 7 -45 Unknown Enabled G", "ap 8 -45 WPApsk Disabled H", "ap 9 -45 WPA2psk Wpa2Psk I")
        Using running As Running = NewSurvey()
            Dim survey As Form = running.Form
            ' The rule is checked pair by pair: WPA or WPAnone gives WPA, and WPA2 or WPA2psk
            ' gives WPA2; any other authentication falls back to privacy, where Enabled gives WEP,
            ' Disabled gives Disabled, and anything else, as Wpa with Open, leaves it empty.
            Assert.Equal(New String() {"A WPA", "B ", "C WPA2", "D ", "E WPA", "F ", "G WEP", "H Disabled", "I WPA2"},
                         Rows(survey, "survey").Select(Function(row) row.Split("|"c)(0) & " " & row.Split("|"c)(1)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub RefreshClearsTheListAndScansAgain()
        Using running As Running = NewSurvey()
            Dim survey As Form = running.Form
            Device.SetRadio("adapter GSPI86861", "ap 3 -55 WPA2psk Wpa2Psk Store")
            ' Choosing tab 1 rescans and puts the selection back on tab 0.
            CType(Device.Field(survey, "TabControl1"), TabControl).SelectedIndex = 1
            Assert.Equal(New String() {"Store|WPA2|Very Good" & Space(4) & "-55db|3"}, Rows(survey, "survey"))
            Assert.Equal(0, CType(Device.Field(survey, "TabControl1"), TabControl).SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ListsTheComputersOnTheOwnSubnetUntilTheFirstTabIsChosen()
        Dim found() As String = Nothing
        ' Setting SelectedIndex to 3 does not return until the sweep ends, so stopper ticks only
        ' if the sweep pumps messages; otherwise found stays Nothing.
        Using running As Running = NewSurvey(), stopper As New Timer
            Dim survey As Form = running.Form
            Dim tabs As TabControl = Device.Field(survey, "TabControl1")
            stopper.Interval = 20
            AddHandler stopper.Tick,
                Sub()
                    ' Only the first snapshot of three or more hosts is kept, and going back to
                    ' tab 0 is what stops the sweep.
                    If found Is Nothing AndAlso Rows(survey, "networked").Length >= 3 Then
                        found = Rows(survey, "networked")
                        tabs.SelectedIndex = 0
                    End If
                End Sub
            stopper.Start()
            tabs.SelectedIndex = 3
            stopper.Stop()
            Assert.Equal("127.0.0.1|localhost", found(0))
            Assert.Equal("127.0.0.2", found(1).Split("|"c)(0))
            ' The sweep stopped well before .254.
            Assert.InRange(CInt(Device.Field(survey, "i")), 3, 100)
        End Using
    End Sub

    <Fact>
    Public Sub AHeaderClickSortsAndASecondReverses()
        Using running As Running = NewSurvey()
            Dim survey As Form = running.Form
            Dim grid As DataGrid = Device.Field(survey, "DataGrid1")
            ' Row 0, column 3 is the first channel cell, and 5 pixels above it lies that column's
            ' header.
            Dim header As Rectangle = grid.GetCellBounds(0, 3)
            Dim click As New MouseEventArgs(MouseButtons.Left, 1, header.X + 5, header.Y - 5, 0)
            ' The tap puts the grid in focus first; the new order is drawn, with no edit box left over a cell.
            Device.Run(grid, "OnEnter", EventArgs.Empty)
            Dim redrawn As Integer = 0
            AddHandler grid.Invalidated, Sub() redrawn += 1
            Device.Run(grid, "OnMouseDown", click)
            ' Channels come out ascending after the first click; Rows reads the DefaultView, so
            ' the sort shows there.
            Assert.Equal(New String() {"1", "6", "11"}, Rows(survey, "survey").Select(Function(row) row.Split("|"c)(3)).ToArray())
            Assert.NotEqual(0, redrawn)
            Assert.DoesNotContain(grid.Controls.Cast(Of Control)(), Function(box) TypeOf box Is TextBox AndAlso box.Visible)
            Device.Run(grid, "OnMouseDown", click)
            Assert.Equal(New String() {"11", "6", "1"}, Rows(survey, "survey").Select(Function(row) row.Split("|"c)(3)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub NoWirelessAdapterIsReported()
        ' Deleting the radio file in Device.Home is how this test removes the adapter.
        IO.File.Delete(IO.Path.Combine(Device.Home, "radio"))
        Using answers As New Prompts()
            Using running As Running = NewSurvey()
            Dim survey As Form = running.Form
                Assert.Empty(Rows(survey, "survey"))
                ' The Networked Computers tab has no subnet to sweep.
                CType(Device.Field(survey, "TabControl1"), TabControl).SelectedIndex = 3
                Assert.Empty(Rows(survey, "networked"))
            End Using
            Assert.Equal(New String() {"Wireless adapter not set up correctly"}, answers.Seen.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub FlipItReversesTheAddress()
        Dim survey As Object = Activator.CreateInstance(program.GetType("SmartDeviceProject1.Form1"))
        Assert.Equal("02.1.861.291", survey.FlipIt("192.168.1.20"))
    End Sub
End Class

''' <summary>
''' Ends a message loop that waits for a quit message that will never come: the next message it
''' takes throws out of Application.Run.
''' </summary>
Friend Class LoopEnder
    Implements IMessageFilter

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Any message at all triggers this, so the loop ends on whatever comes next.
        Throw New TimeoutException("The program runs on with its window closed")
    End Function
End Class
