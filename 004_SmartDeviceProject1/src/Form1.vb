' Scans nearby wireless access points through the OpenNETCF wireless interface and lists them in a
' sortable grid that Timer1 refreshes. A second tab ping-sweeps hosts 1 to 254 on the local
' address prefix and lists the ones that answer, with their DNS names. The survey and networked
' tables are bound to DataGrid1 and DataGrid2. The flags tmflag, stopflag and rf coordinate the
' timer, the tab handler and the long loops, which all yield through Application.DoEvents. Startup
' goes through main, which checks a registry launch flag, replaces the screen rotation settings
' and restores them when the form closes.
Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Appended to the form title in Form1_Load.
    ''' </summary>
    Private version As String = "  v0.3"
    Private dataSource As DataSet
    Public survey As DataTable
    Private dataSource1 As DataSet
    Public networked As DataTable
    ''' <summary>
    ''' i is the sweep counter on the networked computers tab and also FlipIt's loop counter, so
    ''' both FlipIt calls must finish before the sweep loop starts using it.
    ''' </summary>
    Public i, ii As Integer
    Private j As Integer
    Private x As Integer = -1
    Private ssid, chan, encryption, decibel As String
    ''' <summary>
    ''' Enumerated once when the form is created; every later scan walks this same array, so
    ''' adapters that appear afterwards are not seen.
    ''' </summary>
    Public interfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces
    Public wzc As WirelessZeroConfigNetworkInterface
    Public ap As AccessPoint
    ''' <summary>
    ''' Stays False until Form1_Load has run its first scan, so tab changes raised earlier do not
    ''' start Timer1.
    ''' </summary>
    Private tmflag As Boolean = False
    Private xx As Integer
    ''' <summary>
    ''' Address of the first wireless interface found at load; it stays Nothing when there is none,
    ''' which turns the subnet sweep off.
    ''' </summary>
    Private ip As String
    ''' <summary>
    ''' Cancels a running subnet sweep. The access points tab sets it, and the sweep checks it
    ''' between pings, which works only because the sweep yields with Application.DoEvents.
    ''' </summary>
    Private stopflag As Boolean = False
    Private regkey As RegistryKey
    ''' <summary>
    ''' Rotation values read before the form opens and written back by Form1_Closed; setup holds the
    ''' launch flag.
    ''' </summary>
    Private sAngle, sAutoRotate, setup As Integer
    Private SigStrength As String
    ''' <summary>
    ''' Guards the manual refresh so that a nested selection change during its scan does not start a
    ''' second one.
    ''' </summary>
    Private rf As Boolean = False
    ''' <summary>
    ''' Records whether the networked computers tab (3) was last used; the about tab returns to it.
    ''' </summary>
    Private lastindex As Integer = 0

    Shared Sub main()
        ' GetValue returns Nothing when the value is missing, which becomes 0 here and counts as
        ' not configured; the exit happens before any rotation change, so there is nothing to
        ' undo.
        Form1.regkey = Registry.LocalMachine.CreateSubKey("software\NORVORA")
        Form1.setup = Form1.regkey.GetValue("launch")
        Form1.regkey.Close()
        If Form1.setup = 0 Then
            MsgBox("Wireless network not configured" & vbCrLf & "Program will exit", MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, Nothing)
            Exit Sub
        End If
        Form1.regkey = Registry.LocalMachine.OpenSubKey("System\GDI\Rotation", True)
        Form1.sAngle = Form1.regkey.GetValue("angle")
        Form1.sAutoRotate = Form1.regkey.GetValue("autorotate")
        ' Rotation is forced before the dialog opens and restored by Form1_Closed.
        Form1.regkey.SetValue("angle", 0)
        Form1.regkey.SetValue("autorotate", 134217733)
        Form1.regkey.Close()
        ' Form2 stays visible while the first scan runs and is hidden at the end of Form1_Load.
        Form2.Show()
        Form2.Refresh()
        Try
            ' ShowDialog blocks until the form closes; if it throws, the Closed handler is called
            ' directly so the saved rotation is still written back.
            Form1.ShowDialog()
        Catch ex As Exception
            Form1.Form1_Closed(Nothing, Nothing)
        End Try
    End Sub 'Main


    ''' <summary>
    ''' Writes back the rotation values saved in main; runs on a normal close and from main's
    ''' exception path.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        regkey = Registry.LocalMachine.OpenSubKey("System\GDI\Rotation", True)
        regkey.SetValue("angle", sAngle)
        regkey.SetValue("autorotate", sAutoRotate)
        regkey.Close()
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.Text & version
        ' Order matters: the tables must exist and survey and networked must be assigned before
        ' SetupTableStyles reads their column names.
        Me.CreateDataTable()
        Me.survey = Me.dataSource.Tables(0)
        Me.networked = Me.dataSource1.Tables(0)
        Me.SetupTableStyles()
        DataGrid1.GridLineColor = Color.Black
        DataGrid2.GridLineColor = Color.Black
        ' 21 pixels fits only the header row; each added row grows a grid by 19.
        DataGrid1.Height = 21
        DataGrid2.Height = 21
        Me.Refresh()
        For Each nif As NetworkInterface In interfaces
            If TypeOf (nif) Is WirelessZeroConfigNetworkInterface Then
                wzc = CType(nif, WirelessZeroConfigNetworkInterface)
                ip = wzc.CurrentIpAddress.ToString
                Exit For
            End If
        Next
        ' wzc is still Nothing when no wireless interface was found; the warning is shown but
        ' loading goes on, and later scans then find no access points.
        If Not TypeOf (wzc) Is WirelessZeroConfigNetworkInterface Then
            MsgBox("Wireless adapter not set up correctly", MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, Nothing)
        End If
        ' Enables the access points tab handler, then runs the first scan synchronously before
        ' Form2 is hidden.
        tmflag = True
        mainloop()
        Form2.Hide()
    End Sub
    ''' <summary>
    ''' Performs one scan: Timer1 is paused, and each nearby access point is matched against the
    ''' grid by SSID and channel, then updated or appended. The timer is re-armed only when the
    ''' access points tab is showing. DoEvents calls keep the screen responsive but let tab events
    ''' run in the middle of the scan.
    ''' </summary>
    Public Sub mainloop()
        Application.DoEvents()
        ' An exception anywhere in the scan is swallowed and skips the timer re-arm, so polling
        ' stops until a tab change enables Timer1 again.
        Try
            Timer1.Enabled = False
            For Each nif As NetworkInterface In interfaces
                Application.DoEvents()
                If TypeOf (nif) Is WirelessZeroConfigNetworkInterface Then
                    wzc = CType(nif, WirelessZeroConfigNetworkInterface)
                    Application.DoEvents()
                    If wzc.NearbyAccessPoints.Count() > 0 Then
                        For Each ap In wzc.NearbyAccessPoints
                            Application.DoEvents()
                            ssid = ap.Name
                            ' Cases without a body leave encryption empty for this access point.
                            encryption = ""
                            ' Authentication mode gives a first value; the privacy switch below
                            ' can override it.
                            Select Case ap.AuthenticationMode
                                Case AuthMode.WPAnopreauth
                                Case AuthMode.Open
                                Case AuthMode.Shared
                                Case AuthMode.Unknown
                                Case AuthMode.WPA
                                    encryption = "WPA"
                                Case AuthMode.WPA2
                                    encryption = "WPA2"
                                Case AuthMode.WPA2psk
                                    encryption = "WPA2"
                                Case AuthMode.WPAnone
                                    encryption = "WPA"
                                Case AuthMode.WPApsk
                                    encryption = "WPA"
                            End Select
                            Application.DoEvents()
                            ' Privacy Disabled or Enabled overrides the authentication result,
                            ' while the WPA variants keep it. Example: WPApsk with Wpa privacy
                            ' shows WPA, and Open with Enabled privacy shows WEP.
                            Select Case ap.Privacy
                                Case PrivacyMode.UnknownEncryption
                                Case PrivacyMode.Wpa
                                Case PrivacyMode.Wpa2
                                Case PrivacyMode.Wpa2Psk
                                Case PrivacyMode.WpaPsk
                                Case PrivacyMode.Disabled
                                    encryption = "Disabled"
                                Case PrivacyMode.Enabled
                                    encryption = "WEP"
                            End Select
                            Application.DoEvents()
                            ' Trailing spaces pad each label before the decibel reading is
                            ' appended to it.
                            Select Case ap.SignalStrength.Strength
                                Case StrengthType.Excellent
                                    SigStrength = "Excellent     "
                                Case StrengthType.VeryGood
                                    SigStrength = "Very Good  "
                                Case StrengthType.Good
                                    SigStrength = "Good          "
                                Case StrengthType.Low
                                    SigStrength = "Low           "
                                Case StrengthType.VeryLow
                                    SigStrength = "Very Low    "
                                Case StrengthType.NoSignal
                                    SigStrength = "None          "
                            End Select
                            decibel = ap.SignalStrength.Decibels.ToString & "db"
                            chan = "ch = " & ap.Channel.ToString
                            ' Rows are identified by SSID plus channel and read in display order,
                            ' so matching also works after a header-click sort; two access points
                            ' with the same SSID on the same channel share a row.
                            For row As Integer = 1 To DataGrid1.VisibleRowCount
                                Application.DoEvents()
                                If DataGrid1.Item(row - 1, 0) = ssid And DataGrid1.Item(row - 1, 3) = ap.Channel Then
                                    If DataGrid1.Item(row - 1, 2) <> SigStrength Then
                                        ' For an existing row only the signal cell is rewritten;
                                        ' GoTo then skips the append below.
                                        DataGrid1.Item(row - 1, 2) = SigStrength & "  " & decibel
                                        DataGrid1.Invalidate()
                                    End If
                                    GoTo l1
                                End If
                            Next
                            ' New access point: the grid grows by one row height and a row is
                            ' added to the bound survey table.
                            DataGrid1.Height += 19
                            survey.Rows.Add(New Object() {ssid, encryption, SigStrength & "  " & decibel, ap.Channel})
l1:
                            Application.DoEvents()
                            TabControl1.Refresh()
                            Application.DoEvents()
                        Next
                    End If
                End If
            Next
            ' Polling continues only while the access points tab is selected; other tabs leave
            ' Timer1 off.
            If TabControl1.SelectedIndex = 0 Then
                Timer1.Enabled = True
            End If

        Catch ex As Exception

        End Try
        Application.DoEvents()
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        mainloop()
    End Sub
    ''' <summary>
    ''' Tabs 1 and 2 act as buttons and immediately reselect another tab; each reselection raises
    ''' this handler again, nested inside the current call.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        Select Case TabControl1.SelectedIndex
            Case 0 'access points
                If tmflag Then
                    lastindex = 0
                    TabPage2.Text = "Networked Computers"
                    TabPage3.Text = "Refresh    "
                    ' Stops any sweep in progress; the sweep sees the flag once its DoEvents call
                    ' returns.
                    stopflag = True
                    networked.Clear()
                    DataGrid2.Height = 21
                    Me.Refresh()
                    stopflag = True
                    Timer1.Enabled = True
                End If
            Case 1 'refresh
                If lastindex = 3 Then
                    TabControl1.SelectedIndex = 3 'networked computers bug fix
                End If
                ' Selecting tab 0 runs Case 0 nested, which stops any sweep and re-enables Timer1
                ' before the manual rescan below.
                TabControl1.SelectedIndex = 0
                If rf = False Then 'and intended for it to run if only rf false

                    rf = True
                    Timer1.Enabled = False 'to make faster and bug fix
                    TabPage3.Text = "Refreshing"
                    ' The survey is cleared and the grid shrunk to its header, so the rescan
                    ' rebuilds every row from scratch.
                    survey.Clear()
                    DataGrid1.Height = 21
                    Me.Refresh()
                    Me.Focus()
                    mainloop()
                    rf = False
                    TabPage3.Text = "Refresh    "
                End If
            Case 2 'about
                ' Selecting the about tab immediately returns to the previous tab (0 or 3), which
                ' runs that case again.
                TabControl1.SelectedIndex = lastindex

            Case 3 'networked computers
                lastindex = 3
                TabPage3.Text = ""
                Timer1.Enabled = False 'disable polling to make faster
                networked.Clear()
                ' Cleared after the resets above so the new sweep is not cancelled at once.
                stopflag = False
                networked.Clear()
                ' With no wireless adapter there is no own subnet to sweep.
                If ip Is Nothing Then Exit Sub
                Dim strTmp As String = FlipIt(ip)
                Dim IndexOf4 As Integer = strTmp.IndexOf(".")
                If IndexOf4 <> -1 Then
                    strTmp = (Mid(strTmp, IndexOf4 + 1))
                    strTmp = FlipIt(strTmp)
                End If

                ' Hosts are pinged one at a time; each unanswered ping can take up to its 400 ms
                ' timeout, so the DoEvents between pings is what lets the access points tab cancel
                ' the sweep.
                For i = 1 To 254
                    If stopflag Then
                        Exit For
                    End If
                    TabPage2.Text = "Checking: " & strTmp & i
                    Application.DoEvents()
                    If Not stopflag AndAlso ping(strTmp & i) Then
                        DataGrid2.Height += 19
                        ' Hosts that answer are added with their reverse DNS name, or an empty
                        ' name when the lookup fails.
                        networked.Rows.Add(New Object() {strTmp & i, IPtoHostName(strTmp & i)})

                        If stopflag Then
                            Exit For
                        End If

                    End If
                    TabPage2.Text = "Networked Computers"
                    DataGrid2.Refresh()
                    Application.DoEvents()
                    Me.Refresh()
                Next
        End Select
    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Reverses a string character by character; Mid is 1-based, so i runs from Length down to 1.
    ''' Uses the class field i as its counter.
    ''' </summary>
    Public Function FlipIt(ByVal host As String) As String
        Dim ReturnValue As String = ""
        For i = host.Length To 1 Step -1
            ReturnValue = ReturnValue & Mid(host, i, 1)
        Next
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Sends one echo with a 400 ms timeout; only a Success status counts, and any exception from
    ''' Send is treated as no reply.
    ''' </summary>
    Private Function ping(ByVal ipaddress As String) As Boolean
        Dim objPing As New Ping()
        Dim objReply As PingReply = Nothing
        Try
            objReply = objPing.Send(ipaddress, 400)
            If objReply.Status.ToString() = "Success" Then
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reverse DNS lookup; any failure yields an empty string instead of an exception.
    ''' </summary>
    Private Function IPtoHostName(ByVal IP As String) As String
        Dim iphostentry As System.Net.IPHostEntry
        Try
            iphostentry = System.Net.Dns.GetHostEntry(IP)
            Return iphostentry.HostName
        Catch ex As Exception
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Binds each grid to its table through a table style whose MappingName equals the table name,
    ''' with column styles mapped to the table's column names, so survey and networked must be
    ''' assigned first. The network list columns are read-only.
    ''' </summary>
    Private Sub SetupTableStyles()
        Dim c As System.Drawing.Color = Drawing.Color.LightBlue

        Dim cs0 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs0
            .Owner = DataGrid1
            .HeaderText = "SSID"
            .MappingName = survey.Columns(0).ColumnName
            .Width = 173
            .AlternatingBackColor = c
        End With
        DataGridTableStyle1.GridColumnStyles.Add(cs0)

        Dim cs1 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs1
            .Owner = DataGrid1
            .HeaderText = "Encryption"
            .MappingName = survey.Columns(1).ColumnName
            .Width = 72
            .AlternatingBackColor = c
        End With
        DataGridTableStyle1.GridColumnStyles.Add(cs1)

        Dim cs2 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs2
            .Owner = DataGrid1
            .HeaderText = "Signal Strength"
            .MappingName = survey.Columns(2).ColumnName
            .Width = 113
            .AlternatingBackColor = c
        End With
        DataGridTableStyle1.GridColumnStyles.Add(cs2)

        Dim cs3 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs3
            .Owner = DataGrid1
            .HeaderText = "Channel"
            .MappingName = survey.Columns(3).ColumnName
            .Width = 60
            .AlternatingBackColor = c
            .Alignment = HorizontalAlignment.Right
        End With
        DataGridTableStyle1.GridColumnStyles.Add(cs3)

        DataGridTableStyle1.MappingName = survey.TableName
        DataGrid1.DataSource = survey


        Dim cs4 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs4
            .Owner = DataGrid2
            .HeaderText = "IP Address"
            .MappingName = networked.Columns(0).ColumnName
            .Width = 130
            .AlternatingBackColor = c
            .ReadOnly = True
        End With
        DataGridTableStyle2.GridColumnStyles.Add(cs4)

        Dim cs5 As New DataGridCustomColumns.DataGridCustomTextBoxColumn
        With cs5
            .Owner = DataGrid2
            .HeaderText = "Computer Name"
            .MappingName = networked.Columns(1).ColumnName
            .Width = 266
            .AlternatingBackColor = c
            .ReadOnly = True
        End With
        DataGridTableStyle2.GridColumnStyles.Add(cs5)
        DataGridTableStyle2.MappingName = networked.TableName
        DataGrid2.DataSource = networked

    End Sub
    ''' <summary>
    ''' Builds two separate DataSets with one table each; Channel is typed Integer so header sorting
    ''' orders channels numerically.
    ''' </summary>
    Private Sub CreateDataTable()
        Me.dataSource = New DataSet

        Dim dt1 As New DataTable("Survey")
        dt1.Columns.Add("SSID", GetType(String))
        dt1.Columns.Add("Encryption", GetType(String))
        dt1.Columns.Add("Signal", GetType(String))
        dt1.Columns.Add("Channel", GetType(Integer))

        dataSource.Tables.Add(dt1)
        ' AllowNew False keeps the grid from offering an empty new-row line; rows are added only
        ' in code.
        dt1.DefaultView.AllowNew = False

        Me.dataSource1 = New DataSet
        Dim dt4 As New DataTable("Networked")
        dt4.Columns.Add("IP", GetType(String))
        dt4.Columns.Add("Computer", GetType(String))

        dataSource1.Tables.Add(dt4)
        dt4.DefaultView.AllowNew = False

    End Sub

    Private Sub DataGrid1_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid1.CurrentCellChanged
    End Sub

    ''' <summary>
    ''' Clicks are passed to SortDataGrid only when the grid has rows.
    ''' </summary>
    Private Sub DataGrid1_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DataGrid1.MouseDown
        If DataGrid1.VisibleRowCount <> 0 Then Call SortDataGrid(sender, e)
    End Sub

    Private Sub DataGrid2_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DataGrid2.CurrentCellChanged
        DataGrid2.CurrentCell = Nothing
    End Sub

    Private Sub DataGrid2_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DataGrid2.MouseDown
        If DataGrid2.VisibleRowCount <> 0 Then Call SortDataGrid(sender, e)
    End Sub
    ''' <summary>
    ''' A left click on a column header sorts the grid's DataTable through its DefaultView, and the
    ''' Sort string toggles. The first click on Signal sets Signal and the next sets Signal DESC. A
    ''' third click goes back to Signal because the string no longer equals the bare column name.
    ''' </summary>
    Public Sub SortDataGrid(ByVal sender As Object, ByVal e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            Dim grid As DataGrid = CType(sender, DataGrid)
            Dim hti As DataGrid.HitTestInfo = grid.HitTest(e.X, e.Y)

            If hti.Type = DataGrid.HitTestType.ColumnHeader Then
                Dim mappingName As String
                Dim dt As DataTable = CType(grid.DataSource, DataTable)
                Dim dv As DataView = dt.DefaultView
                If grid.TableStyles.Count <> 0 Then
                    ' The header index is mapped through the table style when one exists, because
                    ' its column order is the one on screen.
                    mappingName = grid.TableStyles(0).GridColumnStyles(hti.Column).MappingName
                Else
                    mappingName = dt.Columns(hti.Column).ColumnName
                End If

                If dv.Sort = mappingName Then
                    dv.Sort = mappingName & " DESC"
                Else
                    dv.Sort = mappingName
                End If
                grid.Refresh()
            End If
        End If
    End Sub

End Class
