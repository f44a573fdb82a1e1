Imports OpenNETCF.Net
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Net.NetworkInformation
Imports Microsoft.Win32
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Registers a handheld wireless terminal with a server and keeps its local files in step before it
''' starts the local terminal program. Main finds the wireless adapter and forces portrait rotation.
''' Load then either reuses a stored terminal address or shows an on-screen keypad. On the keypad,
''' Enter is pressed twice: first for the server address, then for the terminal's own address (or an
''' entry picked after Search). CheckForUpdate maps the server share, finds this terminal in
''' spcwin.ini and copies changed files. The methods share the octet strings Ip1..Ip4 with Ipcount
''' as the keypad cursor, the raw handle hKey that OpenAdapterKey opens and each caller closes, and
''' HostServer, which ends up holding the mapped share path.
''' </summary>
Public Class Form1

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Appended to the window title in Form1_Load.
    ''' </summary>
    Dim revision As String = "v0.4"
    Dim IpAddress As String
    Dim Ip1 As String
    Dim Ip2 As String
    Dim Ip3 As String
    Dim Ip4 As String
    ''' <summary>
    ''' Keypad cursor used by IpConfig and DisplayIPAddress: 0 is empty, 1-3 cover the first octet's
    ''' digits, 4-6 the second, 7-9 the third and 10-12 the fourth. At 12 the address is complete
    ''' and only "ce" still edits it.
    ''' </summary>
    Dim Ipcount As Integer = 0
    ''' <summary>
    ''' Raw registry handle set by OpenAdapterKey; every method that opens it closes it again with
    ''' Registry.CloseKey.
    ''' </summary>
    Public hKey As Integer
    Public result As Boolean
    ''' <summary>
    ''' True while the keypad edits the server address, False once the server is set and the keypad
    ''' holds the terminal's own address. ButtonEnterClick branches on it, and PictureBox3_MouseDown
    ''' ignores taps while it is True.
    ''' </summary>
    Public SipFlag As Boolean = True
    Public ValueRead As String
    Public gatewayip As String = ""
    ''' <summary>
    ''' Default server address; replaced by the adapter's HostIPAddr value in Form1_Load or by the
    ''' address accepted in ButtonEnterClick.
    ''' </summary>
    Public HostIP As String = "192.168.0.1"
    Public UserName As String = ""
    Public PassWord As String = ""
    Public sf As Integer = 1
    ''' <summary>
    ''' Adapter name taken in Main; forms the registry path Comm\&lt;name&gt;\Parms\TCPIP used by
    ''' OpenAdapterKey and Form1_Load.
    ''' </summary>
    Public NicInUse As String
    Public FileCount As Integer = 0
    Public NumberOfFilesToCopy As Integer = 0
    ''' <summary>
    ''' Holds the resolved host name, then "\\name", then the local mapped path returned by
    ''' LogonToServer (for example \network\host1). Every later server file path is appended to that
    ''' last value.
    ''' </summary>
    Public HostServer As String
    Public DrawButtonFlag As Boolean = True
    Public blink As Boolean = False
    Public ipaddr1 As String
    Public ipaddr2 As String
    Public ExitFlag As Boolean = False
    Public KeypadValue As String
    Public IPAddressInUse As String
    Public tn As String
    Public BitMapdir As String
    Public BindFlag As Boolean = False
    Public Cflag As Boolean = True
    Public PB16Flag As Boolean = False
    Public xleft As Integer = 0
    Public ytop As Integer = 0
    ''' <summary>
    ''' Each entry is "source,target"; CopyFiles splits it at the first comma.
    ''' </summary>
    Public FilesToCopy As New ArrayList()
    ''' <summary>
    ''' Slot 0 holds the terminal count and slots 1..N hold the names, so a device number indexes
    ''' its own name directly.
    ''' </summary>
    Public TerminalNames As New ArrayList()
    Public NumberOfTerminalsInScreensSys As Long
    Public BmpPath As String
    Public DatPath As String
    Public SBFlag As Boolean
    Public DownFlag As Boolean
    Public gaf As Boolean = True
    Public model As Integer
    Public ScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width
    Public ScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height
    Public b0 As PictureButton = New PictureButton()
    Public b1 As PictureButton = New PictureButton()
    Public b2 As PictureButton = New PictureButton()
    Public b3 As PictureButton = New PictureButton()
    Public b4 As PictureButton = New PictureButton()
    Public b5 As PictureButton = New PictureButton()
    Public b6 As PictureButton = New PictureButton()
    Public b7 As PictureButton = New PictureButton()
    Public b8 As PictureButton = New PictureButton()
    Public b9 As PictureButton = New PictureButton()
    Public bce As PictureButton = New PictureButton()
    Public bclear As PictureButton = New PictureButton()
    Public benter As PictureButton = New PictureButton()
    Public bdot As PictureButton = New PictureButton()
    Public bgateway As PictureButton = New PictureButton()
    Public bsearch As PictureButton = New PictureButton()
    Public IpWindowl As PictureButton = New PictureButton()
    Public IpWindowr As PictureButton = New PictureButton()
    Public ListBoxIp As New ListBox()
    Public NumButtons As Byte
    Public psflag As Boolean = False

    ''' <summary>
    ''' Running totals for the "Found x / y" label written by RecursiveCountFiles.
    ''' </summary>
    Private FileTotal, FileUpdate As Integer
    Public storloc As Integer     'Stores value for location in virtual keyboard
    ''' <summary>
    ''' Evaluated when the form instance is created, so Main can walk the adapters before the form
    ''' is shown.
    ''' </summary>
    Private interfaces As NetworkInterface() = OpenNETCF.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
    Private wzc As WirelessZeroConfigNetworkInterface = Nothing
    Private ni As NetworkInterface = Nothing
    Private RegKey As Microsoft.Win32.RegistryKey
    ''' <summary>
    ''' The rotation angle and autorotate values found at start-up, written back in Form1_Closed or
    ''' when ShowDialog throws.
    ''' </summary>
    Private sAngle As Integer
    Private sAutoRotate As Integer
    Private m_items As New ArrayList()
    Private offsetx As Integer = 4
    Private offsety As Integer = 80
    Public ShiftFlag As Boolean = False
    Public OkayFlag As Boolean = False
    Private pnl As New Panel()
    Private pnlb As New Panel()
    Private tb1 As New TextBox()
    Private ss As Integer

    Private Declare Function RegFlushKey Lib "Coredll.dll" (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' Uses the first wireless-zero-config adapter only. It records that adapter's current address
    ''' and name, saves the screen rotation settings and forces 90 degrees with autorotate off, then
    ''' shows the form modally. A normal close restores rotation in Form1_Closed; the Catch restores
    ''' it if ShowDialog throws. With no such adapter the user gets a message and nothing is shown.
    ''' </summary>
    Public Shared Sub Main()

        ' The loop variable is the form's own ni field, so after the match ni still refers to the
        ' adapter whose name is stored in NicInUse.
        For Each My.Forms.Form1.ni In My.Forms.Form1.interfaces
            If TypeOf My.Forms.Form1.ni Is WirelessZeroConfigNetworkInterface Then
                My.Forms.Form1.wzc = CType(My.Forms.Form1.ni, WirelessZeroConfigNetworkInterface)
                My.Forms.Form1.IpAddress = My.Forms.Form1.wzc.CurrentIpAddress.ToString
                My.Forms.Form1.NicInUse = My.Forms.Form1.ni.Name

                My.Forms.Form1.RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\GDI\Rotation", True)
                My.Forms.Form1.sAngle = My.Forms.Form1.RegKey.GetValue("angle")
                My.Forms.Form1.sAutoRotate = My.Forms.Form1.RegKey.GetValue("autorotate")
                My.Forms.Form1.RegKey.SetValue("angle", 90)
                My.Forms.Form1.RegKey.SetValue("autorotate", 0)
                My.Forms.Form1.RegKey.Close()

                Try
                    My.Forms.Form1.ShowDialog()
                Catch
                    My.Forms.Form1.RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\GDI\Rotation", True)
                    My.Forms.Form1.RegKey.SetValue("angle", My.Forms.Form1.sAngle)
                    My.Forms.Form1.RegKey.SetValue("autorotate", My.Forms.Form1.sAutoRotate)
                    My.Forms.Form1.RegKey.Close()
                End Try
                ' Leaves after the first matching adapter, so any later wireless adapters are
                ' ignored.
                Exit Sub
            End If
        Next

        MsgBox("Wireless adapter not set up correctly", MsgBoxStyle.Critical)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Sets PowerOverride to 1 for the session; Form1_Closed puts it back to 0. A stored terminal
    ''' address decides the path. With one, the address and a /24 mask are written into the adapter
    ''' key with DHCP off, and if a server address is also stored the update runs at once. Otherwise
    ''' control reaches cp0 and the server keypad.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\wifi")
        RegKey.SetValue("PowerOverride", 1)
        RegKey.Close()

        Me.Text = Me.Text + "  " + revision

        Cflag = False
        PictureBox16.Visible = True
        PictureBox3.Visible = True
        ScreenSetup()
        DrawButtons()
        Try
            ' A missing key or value throws into the Catch, which leaves IpAddress empty, so a
            ' first run always falls through to the keypad path.
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\pal")
            IpAddress = RegKey.GetValue("ipaddress")
            RegKey.Close()
        Catch
            IpAddress = ""
        End Try
        If IpAddress <> "" Then
            SipFlag = False      'Skip selection of local or Server ip address
            Dim TcpipKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\" & NicInUse & "\Parms\TCPIP")
            TcpipKey.GetValue(IpAddress, "IPAddress")
            TcpipKey.Close()
            ' OpenAdapterKey must run before the Registry calls below because they all write
            ' through hKey.
            OpenAdapterKey()
            Registry.SetValueInteger(hKey, "enabledhcp", 0)  'Use known ip
            Registry.SetValueString(hKey, "ipaddress", IpAddress)  'Use known ip
            Registry.SetValueString(hKey, "subnetmask", "255.255.255.0")  'Use known ip
            ' HostIPAddr is written by ButtonEnterClick when a server address is accepted; an
            ' empty value means no server is known yet, so the keypad is shown instead.
            HostIP = Registry.QueryValueString(hKey, "HostIPAddr")
            result = Registry.CloseKey(hKey)
            If HostIP = "" Then
                GoTo cp0
            End If
            If IpAddress = "" Then
                GoTo cp0
            End If

            ' Rebind makes the adapter apply the static address written above before any network
            ' call is made.
            Rebind()
            ' Fills Ip1..Ip4 from the stored address so the keypad state matches what is
            ' displayed.
            IpParse(IpAddress)
            HideButtons()
            bgateway.Hide()
            Me.BackColor = System.Drawing.Color.Blue
            ' Hide, Show, Refresh and DoEvents force the blue background to paint. The update that
            ' follows runs on the UI thread and blocks painting until it returns.
            Hide()
            Show()
            Refresh()
            Application.DoEvents()

            IpWindowl.Text = "Register IP"
            IpWindowl.ForeColor = System.Drawing.Color.Blue
            IpWindowr.Text = IpAddress
            IpWindowr.Invalidate()
            bgateway.Hide()
            ' True means the files are current and the local program starts, which closes this
            ' form; False returns to server address entry.
            If (CheckForUpdate()) Then
                StartPosi()
            Else
                GetServerIP()
            End If
            Exit Sub
        End If
' Reached when no terminal address or no server address is stored: the keypad comes up prefilled
' with HostIP and the progress widgets stay hidden.
cp0:
        HideButtons()
        GetServerIP()
        TextBox2.Hide()
        Label5.Hide()
        bsearch.Hide()
        ProgressBar2.Hide()
    End Sub
    ''' <summary>
    ''' Runs on every close, including the Close calls on each update failure. It restores the saved
    ''' rotation, clears PowerOverride and drops the three share names that LogonToServer may have
    ''' mapped.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\GDI\Rotation", True)
        RegKey.SetValue("angle", sAngle)
        RegKey.SetValue("autorotate", sAutoRotate)
        RegKey.Close()

        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\wifi")
        RegKey.SetValue("PowerOverride", 0)
        RegKey.Close()
        OpenNETCF.Net.Network.Disconnect("host1", True)
        OpenNETCF.Net.Network.Disconnect("host2", True)
        OpenNETCF.Net.Network.Disconnect("host3", True)
    End Sub

    ''' <summary>
    ''' Handles one keypad token at a time: a digit, "." or "ce". A non-"ce" token first advances
    ''' Ipcount, and the block whose range holds the new value edits that octet. A block can move
    ''' Ipcount, and later blocks see the new value. Example: "1","9","2" give Ip1 "192" with
    ''' Ipcount 3; a fourth digit makes Ipcount 4 and starts Ip2 with no dot needed. An octet out of
    ''' range is shown, reported and cleared, with the cursor set back to the start of that octet.
    ''' </summary>
    Public Sub IpConfig(ByVal y As String)
        Dim x As String = ""

        ' A full address takes no more digits or dots; only "ce" can change it.
        If Ipcount = 12 And y <> "ce" Then Exit Sub
        ' "ce" does not advance the cursor; each block below sets Ipcount back explicitly after
        ' removing a digit.
        If y <> "ce" Then Ipcount = Ipcount + 1

        ' Ipcount 0 also lands here, so "ce" on an empty address leaves Ip1 empty and changes
        ' nothing.
        If Ipcount <= 3 Then
            ' A leading dot is refused. Otherwise the cursor jumps to 3, so the next digit starts
            ' the second octet even if Ip1 has only one or two digits.
            If y = "." Then
                If Ip1 = "" Then
                    Ipcount = 0
                    Exit Sub
                Else
                    Ipcount = 3
                End If
            ElseIf y = "ce" Then
                ' Drops the last digit and sets the cursor to the remaining length, for example
                ' Ip1 "19" becomes "1" with Ipcount 1.
                If Len(Ip1) = 1 Then
                    x = ""
                    Ipcount = 0
                ElseIf Len(Ip1) = 2 Then
                    x = Mid(Ip1, 1, 1)
                    Ipcount = 1
                ElseIf Len(Ip1) = 3 Then
                    x = Mid(Ip1, 1, 2)
                    Ipcount = 2
                End If
            Else
                If Ipcount = 1 Then
                    x = y
                End If
                If Ipcount = 2 Or Ipcount = 3 Then
                    x = Ip1 + y
                End If
            End If
            ' A dot changes only the cursor, not the octet text.
            If y <> "." Then
                Ip1 = x
            End If
            If Ip1 <> "" Then
                ' The octet holds only keypad digits, so CDbl cannot fail here. The first octet
                ' must be 1-223: "300" is shown, reported, and then Ip1 is cleared with Ipcount 0.
                Dim Ipboundary As Double = CDbl(Ip1)
                If Ipboundary < 1 Or Ipboundary > 223 Then
                    DisplayIPAddress()
                    ErrorBox("Must be between 1-223")
                    Ipcount = 0
                    Ip1 = ""
                End If
            End If

        End If

        ' A dot here closes the second octet. An empty octet becomes "0", so typing "10", ".", "."
        ' gives 10.0 with the cursor at the third octet. A dot typed right after three first-octet
        ' digits also lands here, because the increment already moved the cursor to 4.
        If Ipcount >= 4 And Ipcount <= 6 Then
            If y = "." Then
                Ipcount = 6
                If Ip2 = "" Then
                    Ip2 = "0"
                End If
            ElseIf y = "ce" Then
                ' Removing the only digit sets the cursor to 3, the end of the first octet, so the
                ' next "ce" edits Ip1.
                If Len(Ip2) = 1 Then
                    x = ""
                    Ipcount = 3
                ElseIf Len(Ip2) = 2 Then
                    x = Mid(Ip2, 1, 1)
                    Ipcount = 4
                ElseIf Len(Ip2) = 3 Then
                    x = Mid(Ip2, 1, 2)
                    Ipcount = 5
                End If
            Else
                If Ipcount = 4 Then
                    x = y
                End If
                If Ipcount = 5 Or Ipcount = 6 Then
                    x = Ip2 + y
                End If
            End If
            If y <> "." Then
                Ip2 = x
            End If
            If Ip2 <> "" Then
                Dim Ipboundary As Double = CDbl(Ip2)
                If Ipboundary < 0 Or Ipboundary > 255 Then
                    DisplayIPAddress()
                    ErrorBox("Must be between 0-255")
                    Ipcount = 3
                    Ip2 = ""
                End If
            End If

        End If


        ' Same rules as the second octet, applied to Ip3 with cursor range 7-9; clearing its only
        ' digit returns to 6.
        If Ipcount >= 7 And Ipcount <= 9 Then
            If y = "." Then
                Ipcount = 9
                If Ip3 = "" Then
                    Ip3 = "0"
                End If
            ElseIf y = "ce" Then
                If Len(Ip3) = 1 Then
                    x = ""
                    Ipcount = 6
                ElseIf Len(Ip3) = 2 Then
                    x = Mid(Ip3, 1, 1)
                    Ipcount = 7
                ElseIf Len(Ip3) = 3 Then
                    x = Mid(Ip3, 1, 2)
                    Ipcount = 8
                End If
            Else
                If Ipcount = 7 Then
                    x = y
                End If
                If Ipcount = 8 Or Ipcount = 9 Then
                    x = Ip3 + y
                End If
            End If
            If y <> "." Then
                Ip3 = x
            End If
            If Ip3 <> "" Then
                Dim Ipboundary As Double = CDbl(Ip3)
                If Ipboundary < 0 Or Ipboundary > 255 Then
                    DisplayIPAddress()
                    ErrorBox("Must be between 0-255")
                    Ipcount = 6
                    Ip3 = ""
                End If
            End If

        End If

        ' Same rules applied to Ip4 with cursor range 10-12; a dot fills an empty octet with "0"
        ' and completes the address at 12.
        If Ipcount >= 10 And Ipcount <= 12 Then
            If y = "." Then
                Ipcount = 12
                If Ip4 = "" Then
                    Ip4 = "0"
                End If
            ElseIf y = "ce" Then
                If Len(Ip4) = 1 Then
                    x = ""
                    Ipcount = 9
                ElseIf Len(Ip4) = 2 Then
                    x = Mid(Ip4, 1, 1)
                    Ipcount = 10
                ElseIf Len(Ip4) = 3 Then
                    x = Mid(Ip4, 1, 2)
                    Ipcount = 11
                End If
            Else
                If Ipcount = 10 Then
                    x = y
                End If
                If Ipcount = 11 Or Ipcount = 12 Then
                    x = Ip4 + y
                End If
            End If
            If y <> "." Then
                Ip4 = x
            End If
            If Ip4 <> "" Then
                Dim Ipboundary As Double = CDbl(Ip4)
                If Ipboundary < 0 Or Ipboundary > 255 Then
                    DisplayIPAddress()
                    ErrorBox("Must be between 0-255")
                    Ipcount = 9
                    Ip4 = ""
                End If
            End If

        End If
        ' Always runs last, so the display and IpAddress reflect whatever the blocks above left.
        DisplayIPAddress()

    End Sub

    ''' <summary>
    ''' Main synchronisation pass. It resolves the server name, maps the share and waits for
    ''' spcwin.ini. It then finds the device line whose address equals IpAddress, checks that
    ''' terminal's folder, picks a display name and applies new credentials. Last, it chooses the
    ''' bitmap source, counts and copies changed files and returns True so the caller starts the
    ''' local program. It returns False for an invalid terminal so the caller shows the keypad
    ''' again. On other failures it closes the form.
    ''' </summary>
    Public Function CheckForUpdate() As Boolean
        ' IPAddress.Parse throws a FormatException if HostIP is not a dotted address, before any
        ' screen change happens.
        Dim HostServerIP As System.Net.IPAddress = System.Net.IPAddress.Parse(HostIP)
        Dim cepath As String
        Dim k As Integer
        Dim FromPath, ToPath, line, lineLCase As String
        Dim DeviceNum As Short
        Dim ipaddresspos As Integer
        Dim cepos As Integer
        Dim myex As Exception
        Dim lineLCase1 As String

        HideButtons()
        Label5.Text = ""
        TextBox2.Show()
        TextBox2.Text = TextBox2.Text + "Establishing Connection . . ." & vbCrLf
        Wait(2)
        TextBox2.Focus()
        Application.DoEvents()

        TextBox2.Text = TextBox2.Text + "Resolving Host " & HostIP & vbCrLf
        ' A reverse lookup that gives back the address text itself counts as unresolved, so it is
        ' cleared to empty.
        HostServer = IPToHostName(HostIP)

        If HostIP = HostServer Then HostServer = ""


        ' One retry after a Rebind, because the adapter may not yet be bound to the new address.
        ' psflag is set before the error and the close.
        If HostServer = "" Then
            Rebind()
            HostServer = IPToHostName(HostIP)
            If HostIP = HostServer Then HostServer = ""
            If HostServer = "" Then
                psflag = True
                ErrorBox("Server Not Found, Check the IP address")
                Close()
                Exit Function
            End If
        End If

        TextBox2.Text = TextBox2.Text + "Host name: \\" & HostServer & vbCrLf

        ' LogonToServer maps HostServer & "\sc", so the UNC prefix has to be added here.
        HostServer = "\\" + HostServer
        Wait(2)
        TextBox2.Text = TextBox2.Text + "Logging on to server . . . "


        ' From here HostServer is the local mapped path, not the UNC name.
        HostServer = LogonToServer(HostServer)

        TextBox2.Text = TextBox2.Text + "Checking for updates . . ." & vbCrLf

        ' Polls up to 30 times, one second apart, for the mapped share to show the ini file.
        For k = 1 To 30
            If File.Exists(HostServer + "\spcwin.ini") Then
                Exit For
            Else
                Wait(1)
            End If
        Next k
        If (File.Exists(HostServer + "\spcwin.ini")) Then
            Dim sr As StreamReader = New StreamReader(HostServer + "\spcwin.ini")
            'Continue to read until you reach end of file.

            Try

                ' This loop has no exit test. It leaves by GoTo on a matching device line, or by
                ' an exception when ReadLine returns Nothing at end of file and a string call on
                ' it throws.
                Do

                    line = sr.ReadLine()
                    Application.DoEvents()
                    lineLCase = LCase(line)
                    line = lineLCase

                    If line.StartsWith("device") Then
                        'Remove all spaces
                        Dim p As Integer = 0
                        While p <> -1
                            p = line.IndexOf(" ")
                            If p <> -1 Then
                                line = line.Remove(p, 1)
                            End If
                        End While
                        'look for device=XXX.XXX.XXX.XXX
                        ipaddresspos = line.IndexOf("=")
                        cepos = line.IndexOf("c")
                        If ipaddresspos <> -1 Then
                            If IpAddress = line.Substring(ipaddresspos + 1) Then

                                DeviceNum = line.Substring(cepos + 2, ipaddresspos - (cepos + 2))
                                ' CheckForCE returning 0 rejects the terminal, while 1 or 2 are
                                ' accepted. CheckForTN must also pass; it sets tn as a side
                                ' effect, which is used below for the name.
                                If CheckForCE("term" & DeviceNum) = 0 Then
                                    sr.Close()
                                    ErrorBox("Term " & DeviceNum & " (" & IpAddress & ") is not a valid terminal")
                                    GoTo cp1
                                End If
                                If CheckForTN("term" & DeviceNum) = False Then
                                    sr.Close()
                                    ErrorBox("Not a Valid Terminal")
                                    GoTo cp1
                                Else
                                    GoTo cp2
                                End If

                            End If
                        End If
                    End If


                Loop

            Catch myex
                ' Only an exception whose lowercased text contains "io.exception" offers to start
                ' the existing local copy. Any other exception, including the end-of-file one,
                ' falls through to the not-found error.
                lineLCase1 = LCase(myex.ToString)
                If lineLCase1.IndexOf("io.exception") <> -1 Then
                    If CheckPosiRun("Files in \SC or C\SC\") Then
                        Return True
                    End If
                End If

            End Try
            ' Reached when the file ended with no matching line: the form is closed and execution
            ' drops into cp1, which returns False.
            sr.Close()
            ErrorBox("IP Address not found in spcwin.ini, Program will exit")
            Close()
' Restores the keypad and the gateway button so another address can be entered.
cp1:
            ShowButtons()
            bgateway.Show()
            bgateway.Text = "Gateway:IP"
            bgateway.Invalidate()
            Return False
cp2:
            sr.Close()
        Else

            If CheckPosiRun("Spcwin.ini") Then
                Return True
            Else
                ErrorBox("Couldn't access file 'spcwin.ini', Program will exit")
                Close()
                Exit Function
            End If
        End If

        ' A Short compared with Nothing tests for zero, so a device numbered 0 is handled the same
        ' as an unmatched one.
        If DeviceNum = Nothing Then
            If CheckPosiRun("Spcwin.ini") Then
                Return True
            Else
                ErrorBox("Couldn't access on file 'spcwin.ini', Program will exit")
                Close()
            End If

            Exit Function
        End If

        'Get terminal name, first from winterm.ini, then screens.sys
        If tn <> "" Then
            IpWindowl.Text = tn
        Else
            If DeviceNum <= NumberOfTerminalsInScreensSys Then
                IpWindowl.Text = TerminalNames(DeviceNum)
            Else
                IpWindowl.Text = "Term " & DeviceNum
            End If
        End If
        IpWindowl.Invalidate()
        Application.DoEvents()
        FromPath = HostServer
        ToPath = "\sc"
        cepath = ""
        'Check for new devices
        If Directory.Exists(FromPath + "\j2ce") Then
            cepath = "\j2ce"
        ElseIf Directory.Exists(FromPath + "\j2ce200cx") Then
            cepath = "\j2ce200cx"
        End If
        'Check for new credentials
        CheckForNewCred("term" & DeviceNum)
        'Copy the bitmaps
        If CheckForBmpOverride("term" & DeviceNum) Then
            'If override then check that the directory exists on the server
            If CheckDir(FromPath, BitMapdir) Then
                GoTo cp4
            End If
            ErrorBox("Bitmap Override Directory " & FromPath & BitMapdir & " Doesn't Exist")
            Close()
            Exit Function
        End If
        If CheckDir(FromPath, "\bmp\bmphh") Then
            'Do nothing
        Else
            ErrorBox(FromPath + "\bmp\bmphh Bitmap directory not found")
            Close()
            Exit Function
        End If
cp4:
        ' Four trees are queued in a fixed order: shared terminal files into \sc, data into
        ' DatPath, bitmaps into BmpPath, then this terminal's own folder into \sc. CopyFiles
        ' copies in list order, so same-named per-terminal files are written after the shared
        ' ones. DatPath and BmpPath come from winterm.ini through CheckForBmpOverride.
        FilesToCopy.Clear()
        Label5.Show()
        FileTotal = 0 : FileUpdate = 0
        ' A missing source folder closes the form, and the update ends there.
        CountFiles(FromPath + "\terms\termhh", ToPath)
        If Visible Then CountFiles(FromPath + "\dat\dathh", DatPath)
        If Visible Then CountFiles(FromPath + BitMapdir, BmpPath)
        If Visible Then CountFiles(FromPath + "\terms\term" & DeviceNum, ToPath)
        If Not Visible Then Exit Function

        ' CopyFiles counts FileCount down while NumberOfFilesToCopy keeps the total for the
        ' progress bar.
        FileCount = FilesToCopy.Count
        NumberOfFilesToCopy = FileCount
        If FileCount <> 0 Then
            ' CopyFiles rewrites everything after " =" on each file to show the remaining count,
            ' so this text must end with the count.
            TextBox2.Text = TextBox2.Text + "Files left to copy = " & FileCount
            Me.BackColor = System.Drawing.Color.Blue
            Label5.Show()
            ProgressBar2.Value = 0
            ProgressBar2.Show()
            CopyFiles()
        End If
        Application.DoEvents()
        If BindFlag Then
            TextBox2.Text = TextBox2.Text + "Rebinding . . ." & vbCrLf
            Rebind()
            BindFlag = False
        End If
        TextBox2.Text = TextBox2.Text + "Launching Application . . ." & vbCrLf

        Return True
    End Function

    ''' <summary>
    ''' Sets BitMapdir even when it returns False and always sleeps three seconds first. True only
    ''' when the folder exists and holds at least one file directly inside it; subfolders are not
    ''' counted.
    ''' </summary>
    Public Function CheckDir(ByVal SourceDir As String, ByVal BmpDir As String) As Boolean
        Dim Files As Integer = 0
        BitMapdir = BmpDir
        Wait(3)
        If (Directory.Exists(SourceDir & BmpDir)) Then
            Dim di As DirectoryInfo = New DirectoryInfo(SourceDir & BmpDir)
            Dim FileList As FileInfo() = di.GetFiles()
            Dim MyFile As FileInfo
            For Each MyFile In FileList
                Files = Files + 1
            Next MyFile
            If Files = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shows the octets up to the one being typed, with a trailing dot once an octet is closed:
    ''' Ipcount 3 with Ip1 "192" and Ip2 empty shows "192.". IpAddress is always rebuilt from all
    ''' four octets, so a partial entry yields text like "10.12.." and callers check the octets
    ''' before using it.
    ''' </summary>
    Public Sub DisplayIPAddress()
        Select Case Ipcount
            Case 0
                IpWindowr.Text = ""
            Case 1, 2
                IpWindowr.Text = Ip1
            Case 3, 4, 5
                IpWindowr.Text = Ip1 & "." & Ip2
            Case 6, 7, 8
                IpWindowr.Text = Ip1 & "." & Ip2 & "." & Ip3
            Case 9, 10, 11
                IpWindowr.Text = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
            Case 12
                IpWindowr.Text = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
        End Select
        IpAddress = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
        IpWindowr.Invalidate()
    End Sub

    ''' <summary>
    ''' Stores the registered address so the next start goes straight to the update, then flushes
    ''' the registry. The local program is started with \sc as the current directory. The form
    ''' closes whether or not the program existed.
    ''' </summary>
    Public Sub StartPosi()
        Const HKEY_LOCAL_MACHINE As Integer = &H80000002
        Application.DoEvents()

        Cursor.Show()

        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\pal")
        RegKey.SetValue("ipaddress", IpAddress)
        RegKey.Close()
        RegFlushKey(HKEY_LOCAL_MACHINE)  'Flush the local machine key, thereby flushing the registry

        If File.Exists("\sc\positerm.exe") Then
            Directory.SetCurrentDirectory("\sc")
            System.Diagnostics.Process.Start("\sc\positerm.exe", "")
        Else
            ErrorBox("File Does Not Exist, \sc\positerm.exe")
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Percentage done from total and remaining, for example 10 total with 4 left gives 100 - 40 =
    ''' 60. CopyFiles is only called with a non-zero total, so the division has a divisor.
    ''' </summary>
    Public Sub UpdateProgress(ByVal FilesToCopy As Integer, ByVal filecount As Integer)
        ProgressBar2.Value = 100 - ((filecount / FilesToCopy) * 100)
    End Sub

    ''' <summary>
    ''' Fixed pixel layout for the 272x480 portrait screen. Digits form a 3x4 grid starting at
    ''' (45,123) with a 60 px column step and a 55 px row step; b6, for example, sits at x = 45 +
    ''' 120 = 165, y = 123 + 55 = 178. Gateway and Search share one rectangle at (22,355), so only
    ''' one of them is shown at a time.
    ''' </summary>
    Public Sub ArrangeButtons()
        Dim buttonw As Integer = 45
        Dim buttonh As Integer = 45

        Dim bmphl As New Bitmap(ImageList13.Images(0))
        Dim bmpenterl As New Bitmap(ImageList5.Images(0))
        Dim bmpinstructions As New Bitmap(ImageList4.Images(2))
        Dim bmpdv As New Bitmap(ImageList4.Images(2))

        Dim buttonleftm As Integer = 45
        Dim buttontopm As Integer = 123
        Dim buttondiffh As Integer = 60
        Dim buttondiffv As Integer = 55
        Dim Ipwindowtop As Integer = 60
        Dim Ipwindowleft As Integer = 122
        Dim iplabeltop As Integer = 60
        Dim iplabelleft As Integer = 15
        Dim canceltop As Integer = 355
        Dim entertop As Integer = 355
        Dim keystop As Integer = 355
        Dim keysleft As Integer = 22
        Dim cancelleft As Integer = 95
        Dim enterleft As Integer = 168
        Dim Ipwindowwidth As Integer = 122
        Dim bhw As Integer = 108
        Dim bhh As Integer = 40

        IpWindowl.BackgroundImage = bmphl
        IpWindowr.BackgroundImage = bmpenterl
        IpWindowr.Bounds = New Rectangle(Ipwindowleft, Ipwindowtop, Ipwindowwidth, bhh)
        IpWindowl.Bounds = New Rectangle(iplabelleft, iplabeltop, bhw, bhh)

        'Arrange the buttons
        b1.Bounds = New Rectangle(buttonleftm, buttontopm, buttonw, buttonh)
        b2.Bounds = New Rectangle(buttonleftm + buttondiffh, buttontopm, buttonw, buttonh)
        b3.Bounds = New Rectangle(buttonleftm + (buttondiffh * 2), buttontopm, buttonw, buttonh)
        b4.Bounds = New Rectangle(buttonleftm, buttontopm + buttondiffv, buttonw, buttonh)
        b5.Bounds = New Rectangle(buttonleftm + (buttondiffh), buttontopm + buttondiffv, buttonw, buttonh)
        b6.Bounds = New Rectangle(buttonleftm + (buttondiffh * 2), buttontopm + buttondiffv, buttonw, buttonh)
        b7.Bounds = New Rectangle(buttonleftm, buttontopm + (buttondiffv * 2), buttonw, buttonh)
        b8.Bounds = New Rectangle(buttonleftm + (buttondiffh), buttontopm + (buttondiffv * 2), buttonw, buttonh)
        b9.Bounds = New Rectangle(buttonleftm + (buttondiffh * 2), buttontopm + (buttondiffv * 2), buttonw, buttonh)
        b0.Bounds = New Rectangle(buttonleftm, buttontopm + (buttondiffv * 3), buttonw, buttonh)
        bdot.Bounds = New Rectangle(buttonleftm + buttondiffh, buttontopm + (buttondiffv * 3), buttonw, buttonh)
        bce.Bounds = New Rectangle(buttonleftm + (buttondiffh * 2), buttontopm + (buttondiffv * 3), buttonw, buttonh)


        bclear.Bounds = New Rectangle(cancelleft, canceltop, 66, 47)
        benter.Bounds = New Rectangle(enterleft, entertop, 66, 47)


        'Arrange the Dvaddress buttons
        bgateway.Bounds = New Rectangle(keysleft, keystop, 66, 47)
        bsearch.Bounds = New Rectangle(keysleft, keystop, 66, 47)
    End Sub

    ''' <summary>
    ''' One-time setup guarded by DrawButtonFlag. Each run calls AddHandler, and calling it twice
    ''' would attach a second handler, so a key would fire twice. Handlers go on MouseDown so a key
    ''' acts on touch. ArrangeButtons at the end places every control.
    ''' </summary>
    Public Sub DrawButtons()

        If DrawButtonFlag = True Then
            'Only needs to be done once, after that it is just moved
            DrawButtonFlag = False

            'Load the button picture from the resource bmp
            Dim BmpButtonNormal As New Bitmap(ImageList1.Images(0))
            Dim BmpButtonPressed As New Bitmap(ImageList1.Images(1))
            Dim BmpEnterNormal As New Bitmap(ImageList2.Images(6))
            Dim BmpEnterPressed As New Bitmap(ImageList2.Images(7))
            Dim BmpClearPressed As New Bitmap(ImageList2.Images(0))
            Dim BmpClearNormal As New Bitmap(ImageList2.Images(1))
            Dim BmpGatewayNormal As New Bitmap(ImageList2.Images(4))
            Dim BmpGatewayPressed As New Bitmap(ImageList2.Images(5))
            Dim BmpSearchNormal As New Bitmap(ImageList2.Images(2))
            Dim BmpSearchPressed As New Bitmap(ImageList2.Images(3))

            Dim BmpUp As New Bitmap(ImageList3.Images(0))
            Dim BmpDown As New Bitmap(ImageList3.Images(1))
            Dim BmpLeft As New Bitmap(ImageList3.Images(2))
            Dim BmpRight As New Bitmap(ImageList3.Images(3))

            Dim BmpIpWindowl As New Bitmap(ImageList13.Images(0))
            Dim BmpIpWindowr As New Bitmap(ImageList5.Images(0))
            Dim BmpInstructions As New Bitmap(ImageList6.Images(0))

            Dim Buttonfont As New Font("arial", 18, FontStyle.Bold)
            Dim DevAdrs As New Font("arial", 10, FontStyle.Bold)
            Dim ipfont1 As New Font("arial", 12, FontStyle.Bold)
            Dim ipfont2 As New Font("arial", 14, FontStyle.Bold)

            'IpWindow
            IpWindowr.Parent = Me
            IpWindowr.BackgroundImage = BmpIpWindowr
            IpWindowr.Font = ipfont1
            IpWindowr.ForeColor = System.Drawing.Color.Black
            IpWindowr.BringToFront()

            'Server IP Window
            IpWindowl.Parent = Me
            IpWindowl.BackgroundImage = BmpIpWindowl
            IpWindowl.Font = ipfont2
            IpWindowl.BringToFront()

            '-----numbers---
            b1.Parent = Me
            b1.ForeColor = System.Drawing.Color.Black
            b1.BackgroundImage = BmpButtonNormal
            b1.PressedImage = BmpButtonPressed
            b1.Text = "1"
            b1.Font = Buttonfont
            b1.BringToFront()
            AddHandler b1.MouseDown, AddressOf Button1Click

            b2.Parent = Me
            b2.ForeColor = System.Drawing.Color.Black
            b2.BackgroundImage = BmpButtonNormal
            b2.PressedImage = BmpButtonPressed
            b2.Text = "2"
            b2.Font = Buttonfont
            b2.BringToFront()
            AddHandler b2.MouseDown, AddressOf Button2Click

            b3.Parent = Me
            b3.ForeColor = System.Drawing.Color.Black
            b3.BackgroundImage = BmpButtonNormal
            b3.PressedImage = BmpButtonPressed
            b3.Text = "3"
            b3.Font = Buttonfont
            b3.BringToFront()
            AddHandler b3.MouseDown, AddressOf Button3Click

            b4.Parent = Me
            b4.ForeColor = System.Drawing.Color.Black
            b4.BackgroundImage = BmpButtonNormal
            b4.PressedImage = BmpButtonPressed
            b4.Text = "4"
            b4.Font = Buttonfont
            b4.BringToFront()
            AddHandler b4.MouseDown, AddressOf Button4Click

            b5.Parent = Me
            b5.ForeColor = System.Drawing.Color.Black
            b5.BackgroundImage = BmpButtonNormal
            b5.PressedImage = BmpButtonPressed
            b5.Text = "5"
            b5.Font = Buttonfont
            b5.BringToFront()
            AddHandler b5.MouseDown, AddressOf Button5Click

            b6.Parent = Me
            b6.ForeColor = System.Drawing.Color.Black
            b6.BackgroundImage = BmpButtonNormal
            b6.PressedImage = BmpButtonPressed
            b6.Text = "6"
            b6.Font = Buttonfont
            b6.BringToFront()
            AddHandler b6.MouseDown, AddressOf Button6Click

            b7.Parent = Me
            b7.ForeColor = System.Drawing.Color.Black
            b7.BackgroundImage = BmpButtonNormal
            b7.PressedImage = BmpButtonPressed
            b7.Text = "7"
            b7.Font = Buttonfont
            b7.BringToFront()
            AddHandler b7.MouseDown, AddressOf Button7Click

            b8.Parent = Me
            b8.ForeColor = System.Drawing.Color.Black
            b8.BackgroundImage = BmpButtonNormal
            b8.PressedImage = BmpButtonPressed
            b8.Text = "8"
            b8.Font = Buttonfont
            b8.BringToFront()
            AddHandler b8.MouseDown, AddressOf Button8Click

            b9.Parent = Me
            b9.ForeColor = System.Drawing.Color.Black
            b9.BackgroundImage = BmpButtonNormal
            b9.PressedImage = BmpButtonPressed
            b9.Text = "9"
            b9.Font = Buttonfont
            b9.BringToFront()
            AddHandler b9.MouseDown, AddressOf Button9Click

            b0.Parent = Me
            b0.ForeColor = System.Drawing.Color.Black
            b0.BackgroundImage = BmpButtonNormal
            b0.PressedImage = BmpButtonPressed
            b0.Text = "0"
            b0.Font = Buttonfont
            b0.BringToFront()
            AddHandler b0.MouseDown, AddressOf Button0Click

            bdot.Parent = Me
            bdot.ForeColor = System.Drawing.Color.Black
            bdot.BackgroundImage = BmpButtonNormal
            bdot.PressedImage = BmpButtonPressed
            bdot.Text = "."
            bdot.Font = Buttonfont
            bdot.BringToFront()
            AddHandler bdot.MouseDown, AddressOf ButtonDotClick

            bce.Parent = Me
            bce.ForeColor = System.Drawing.Color.Black
            bce.BackgroundImage = BmpButtonNormal
            bce.PressedImage = BmpButtonPressed
            bce.Text = "ce"
            bce.Font = Buttonfont
            bce.BringToFront()
            AddHandler bce.MouseDown, AddressOf ButtonCeClick

            bclear.Parent = Me
            bclear.BackgroundImage = BmpGatewayNormal
            bclear.PressedImage = BmpGatewayPressed
            bclear.BringToFront()
            AddHandler bclear.MouseDown, AddressOf ButtonClearClick

            benter.Parent = Me
            benter.BackgroundImage = BmpEnterNormal
            benter.PressedImage = BmpEnterPressed
            benter.BringToFront()
            AddHandler benter.MouseDown, AddressOf ButtonEnterClick


            bgateway.Parent = Me
            bgateway.ForeColor = System.Drawing.Color.Black
            bgateway.BackgroundImage = BmpSearchNormal
            bgateway.PressedImage = BmpSearchPressed
            ' Keeps a caption already set elsewhere, such as "Back", if setup runs after it.
            If bgateway.Text = "" Then
                bgateway.Text = "Gateway:IP"
            End If
            bgateway.Font = DevAdrs
            bgateway.BringToFront()
            AddHandler bgateway.MouseDown, AddressOf ButtonGatewayClick

            bsearch.Parent = Me
            bsearch.ForeColor = System.Drawing.Color.Black
            bsearch.BackgroundImage = BmpSearchNormal
            bsearch.PressedImage = BmpSearchPressed
            bsearch.Text = "Search"
            bsearch.Font = DevAdrs
            ' Search is not brought to front here; ButtonEnterClick does that when it first shows
            ' the button.
            AddHandler bsearch.MouseDown, AddressOf ButtonSearchClick

            ArrangeButtons()
        End If
    End Sub

    ''' <summary>
    ''' Each digit, dot and "ce" handler passes one fixed token to IpConfig.
    ''' </summary>
    Private Sub Button1Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("1")
    End Sub
    Private Sub Button2Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("2")
    End Sub
    Private Sub Button3Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("3")
    End Sub
    Private Sub Button4Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("4")
    End Sub
    Private Sub Button5Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("5")
    End Sub
    Private Sub Button6Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("6")
    End Sub
    Private Sub Button7Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("7")
    End Sub
    Private Sub Button8Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("8")
    End Sub
    Private Sub Button9Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("9")
    End Sub
    Private Sub ButtonCeClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("ce")
    End Sub
    Private Sub Button0Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig("0")
    End Sub
    Private Sub ButtonDotClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        IpConfig(".")
    End Sub
    ''' <summary>
    ''' Clears all four octets and the cursor.
    ''' </summary>
    Private Sub ButtonClearClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ClearIP()
    End Sub
    ''' <summary>
    ''' The caption "Back" marks gateway mode. Entering gateway mode prefills the keypad with the
    ''' saved gateway, or with the server address when none is saved. Back reloads the server
    ''' address and sets SipFlag again. The gateway value itself is stored only by ButtonEnterClick.
    ''' </summary>
    Private Sub ButtonGatewayClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If bgateway.Text = "Back" Then
            SipFlag = True
            IpParse(HostIP)
            IpWindowl.ForeColor = System.Drawing.Color.LimeGreen
            IpWindowl.Text = "Server IP"
            IpWindowl.Invalidate()
            DisplayIPAddress()
            bgateway.Text = "Gateway:IP"
            bgateway.Invalidate()
            bsearch.Hide()
        Else
            bgateway.Text = "Back"
            IpWindowl.ForeColor = System.Drawing.Color.Orange
            IpWindowl.Text = "Gateway IP"
            IpWindowl.Invalidate()
            If gatewayip = "" Then
                IpParse(HostIP)
            Else
                IpParse(gatewayip)
            End If
            DisplayIPAddress()
        End If
    End Sub
    ''' <summary>
    ''' Clears the stored terminal address when the terminal list is showing or ExitFlag is set, so
    ''' the next start asks for an address again.
    ''' </summary>
    Private Sub ButtonExitClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Application.DoEvents()
        If ListBox1.Visible = True Or ExitFlag = True Then
            RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\pal")
            RegKey.SetValue("ipaddress", "")
            RegKey.Close()
            Const HKEY_LOCAL_MACHINE As Integer = &H80000002
            RegFlushKey(HKEY_LOCAL_MACHINE)  'Flush the local machine key, thereby flushing the registry
        End If
        Close()
    End Sub
    ''' <summary>
    ''' Two phases chosen by SipFlag. In the first, the entry is the server, or the gateway in
    ''' gateway mode, and HostIPAddr is saved. In the second, the entry is this terminal's address.
    ''' A keypad entry first takes a free temporary address on the server's subnet. A different
    ''' address than before removes \sc. The chosen address is then written with DHCP off, rebound
    ''' and checked by CheckForUpdate.
    ''' </summary>
    Private Sub ButtonEnterClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ipaddressreg As String
        Dim serverip As String
        Dim ipinuse As String
        ' In list mode, an entry whose name box reads "Invalid" (tagged XP or CE) cannot be
        ' registered.
        If ListBox1.Visible = True Then
            If IpWindowl.Text = "Invalid" Then Exit Sub
        End If
        ' Nothing happens until all four octets hold text.
        If Ip1 = "" Or Ip2 = "" Or Ip3 = "" Or Ip4 = "" Then Exit Sub
        PictureBox1.Focus()
        Application.DoEvents()
        TextBox2.Text = ""
        If SipFlag Then
            If bgateway.Text = "Back" Then
                bgateway.Text = "Gateway:IP"
                bgateway.Invalidate()
                ' In gateway mode Enter saves the typed gateway and returns to server entry
                ' without leaving the first phase.
                gatewayip = IpAddress
                IpWindowl.Text = "Server IP"
                IpWindowl.ForeColor = System.Drawing.Color.LimeGreen
                IpParse(HostIP)
                DisplayIPAddress()
                Exit Sub
            End If
            bgateway.Text = "Back"
            bgateway.Invalidate()
            SipFlag = False
            HostIP = IpAddress
            Me.BackColor = System.Drawing.Color.Blue
            IpWindowl.Text = "Register IP"
            IpWindowl.ForeColor = System.Drawing.Color.Blue
            IpWindowl.Invalidate()
            bsearch.BringToFront()
            bsearch.Show()
            OpenAdapterKey()
            ' Saving the server address under HostIPAddr is what lets Form1_Load skip the keypad
            ' on the next start.
            result = Registry.SetValueString(hKey, "HostIPAddr", HostIP)  'save the NS/WINS ipaddress for the host to use it again
            result = Registry.CloseKey(hKey)
            ' Keeps the server's first three octets, so the terminal address starts on the
            ' server's subnet.
            DisplayPartialIP()

        Else
            bgateway.Visible = False
            serverip = IpAddress
            IpWindowr.Text = IpAddress
            IpWindowr.Invalidate()
            ListBox1.Hide()
            benter.Hide()
            Application.DoEvents()
            Try
                OpenAdapterKey()
                ipinuse = Registry.QueryValueString(hKey, "ipaddress")
                result = Registry.CloseKey(hKey)
                ipinuse = Mid(ipinuse, 1, ipinuse.Length() - 1)
            Catch
                ipinuse = ""
            End Try

            ' The digit keys are visible only when the address was typed; Search hides them, so a
            ' list selection skips the temporary-address step.
            If b0.Visible = True Then
                HideButtons()
                Application.DoEvents()
                IpParse(HostIP)
                Ip4 = "251"
                ' Strings written through this Registry helper get a NUL terminator, the same one
                ' stripped when values are read.
                ipaddressreg = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4 & Chr(0)
                IpAddress = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
                OpenAdapterKey()
                result = Registry.SetValueString(hKey, "IPAddress", ipaddressreg)  'save the post temporary ip address
                ipaddressreg = "255.255.255.0" & Chr(0)
                result = Registry.SetValueString(hKey, "Subnetmask", ipaddressreg)  'save the post temporary ip address
                result = Registry.SetValueInteger(hKey, "EnableDHCP", 0)
                ipaddressreg = HostIP & Chr(0)
                result = Registry.SetValueString(hKey, "WINS", ipaddressreg)  'save the NS/WINS ipaddress for the host to use it again
                result = Registry.SetValueInteger(hKey, "SearchFlag", 1)
                If gatewayip <> "" Then
                    result = Registry.SetValueString(hKey, "DefaultGateway", gatewayip)
                End If
                result = Registry.CloseKey(hKey)  'Close this registry
                TextBox2.Show()
                TextBox2.Text = TextBox2.Text + "Using temp IP " & Ip1 & "." & Ip2 & "." & Ip3 & ".250" & vbCrLf
                Application.DoEvents()
                Rebind()
                Ip4 = "250"
                ' Probes downward from .250 until an address gives no ping reply. Ip4 is a string,
                ' so "250" - 1 is computed as 249 and stored back as "249". Each probe waits at
                ' most 50 ms.
                Do While PingTest(Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4) = True
                    Ip4 = Ip4 - 1
                    TextBox2.Text = "Using temp IP " & Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4 & vbCrLf
                Loop
                ipaddressreg = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4 & Chr(0)
                IpAddress = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
                OpenAdapterKey()
                result = Registry.SetValueString(hKey, "IPAddress", ipaddressreg)  'save the post temporary ip address
                result = Registry.CloseKey(hKey)
                Rebind()

            End If
            ' A changed terminal address removes local \sc. With the targets gone, the next count
            ' finds no matching dates and queues every file again for the new terminal.
            If serverip <> ipinuse And Directory.Exists("\sc") Then
                HideButtons()
                TextBox2.Text = "Deleting \sc . . ." & vbCrLf
                TextBox2.Show()
                Application.DoEvents()
                DeleteDirectory("\sc")
            End If


            HideButtons()
            If TextBox2.Visible = False Then
                TextBox2.Visible = True
            End If
            TextBox2.Text = TextBox2.Text + "Checking for duplicate IPAddress" & vbCrLf
            IpParse(serverip)
            If serverip <> IPAddressInUse Then
            End If
            ' The chosen address replaces any temporary one and is rebound before the update maps
            ' the share.
            IpAddress = serverip
            ipaddressreg = IpAddress & Chr(0)
            OpenAdapterKey()
            result = Registry.SetValueString(hKey, "IPAddress", ipaddressreg)  'save the post temporary ip address
            result = Registry.SetValueInteger(hKey, "EnableDHCP", 0)
            result = Registry.CloseKey(hKey)  'Close this registry
            TextBox2.Text = TextBox2.Text + "Binding to " & IpAddress & vbCrLf
            Rebind()

            If CheckForUpdate() Then
                StartPosi()
            Else
                GetServerIP()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds a list of the terminals in spcwin.ini. Using a temporary host-prefix .250 address, it
    ''' resolves and maps the server and loads the screens.sys names. It then adds one display line
    ''' to ListBox1 per accepted device line, and that line's address to ListBoxIp at the same
    ''' index. If the server cannot be resolved, the stored address is cleared and the form closes
    ''' through ButtonExitClick.
    ''' </summary>
    Private Sub ButtonSearchClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim ipaddressreg As String
        ' Throws a FormatException before any change if HostIP is not a dotted address.
        Dim HostServerIP As System.Net.IPAddress = System.Net.IPAddress.Parse(HostIP)
        Dim line As String
        Dim i As Integer
        Dim lineLCase As String
        Dim myex As Exception

        benter.Left = 95      'Move the enter button back into proper location
        benter.Top = 357
        bgateway.Hide()
        Me.BackColor = System.Drawing.Color.Black
        TextBox2.Text = ""
        HideButtons()
        IpWindowr.Text = HostIP
        IpWindowr.Invalidate()      'Move the ip address back to host
        IpWindowl.Text = "Server IP"
        IpWindowl.ForeColor = System.Drawing.Color.LimeGreen
        IpWindowl.Invalidate()
        Application.DoEvents()

        IpParse(HostIP)
        Ip4 = "251"
        ipaddressreg = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
        IpAddress = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
        OpenAdapterKey()
        ' This first write has no NUL terminator, unlike the later writes; .251 is replaced by
        ' .250 before the host is resolved.
        result = Registry.SetValueString(hKey, "IPAddress", ipaddressreg)  'save the post temporary ip address
        ipaddressreg = "255.255.255.0" & Chr(0)
        result = Registry.SetValueString(hKey, "Subnetmask", ipaddressreg)  'save the post temporary ip address
        result = Registry.SetValueInteger(hKey, "EnableDHCP", 0)
        ipaddressreg = HostIP & Chr(0)
        result = Registry.SetValueString(hKey, "WINS", ipaddressreg)  'save the NS/WINS ipaddress for the host to use it again
        result = Registry.SetValueInteger(hKey, "SearchFlag", 1)
        If gatewayip <> "" Then
            result = Registry.SetValueString(hKey, "DefaultGateway", gatewayip)
        End If
        result = Registry.CloseKey(hKey)  'Close this registry

        Ip4 = "250"
        TextBox2.Show()
        TextBox2.Text = "Using temp IP " & Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4 & vbCrLf
        Rebind()
        ' Set early so any exit from this search clears the stored terminal address.
        ExitFlag = True
        ipaddressreg = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4 & Chr(0)
        IpAddress = Ip1 & "." & Ip2 & "." & Ip3 & "." & Ip4
        OpenAdapterKey()
        result = Registry.SetValueString(hKey, "IPAddress", ipaddressreg)  'save the post temporary ip address
        result = Registry.CloseKey(hKey)  'Close this registry

        TextBox2.Text = TextBox2.Text + "Resolving Host " & HostIP & vbCrLf
        HostServer = IPToHostName(HostIP)
        If HostServer = "" Then
            Rebind()
            HostServer = IPToHostName(HostIP)
            If HostServer = "" Then
                ErrorBox("No Network Connection, Check the IP address of the server and Reboot if necessary")
                ExitFlag = True
                ButtonExitClick(sender, e)
                Exit Sub
            End If
        End If
        HostServer = "\\" + HostServer
        TextBox2.Text = TextBox2.Text + "Host Name: " & HostServer & vbCrLf
        TextBox2.Text = TextBox2.Text + "Logging on to server . . . "
        HostServer = LogonToServer(HostServer)
        GetTerminalNamesFromScreensSys()
        TextBox2.Text = TextBox2.Text + "Reading spcwin.ini" & vbCrLf
        For i = 1 To 30
            If (File.Exists(HostServer + "\spcwin.ini")) Then
                Exit For
            Else
                Wait(1)
            End If
        Next i
        If (File.Exists(HostServer + "\spcwin.ini")) Then

            ' ListBox1 and ListBoxIp must stay index-aligned; ListBox1_SelectedIndexChanged reads
            ' the address at the selected display index.
            ListBox1.Items.Clear()
            ListBoxIp.Items.Clear()
            Dim sr As StreamReader = New StreamReader(HostServer + "\spcwin.ini")
            'Continue to read until you reach end of file.

            Try
                Do

                    line = sr.ReadLine()
                    lineLCase = LCase(line)
                    line = lineLCase

                    If line.StartsWith("device") Then
                        Dim DeviceNamewDevice As String
                        Dim DeviceNum As String
                        Dim TermName As String
                        Dim IpAddress As String
                        Dim OS As String
                        'Remove all spaces
                        Dim p As Integer = 0
                        While p <> -1
                            p = line.IndexOf(" ")
                            If p <> -1 Then
                                line = line.Remove(p, 1)
                            End If
                        End While
                        'look for device=XXX.XXX.XXX.XXX
                        p = line.IndexOf("=")
                        If p <> -1 Then
                            DeviceNum = Mid(lineLCase, lineLCase.IndexOf("ce") + 3, lineLCase.IndexOf("=") - (lineLCase.IndexOf("ce") + 2))
                            DeviceNamewDevice = Mid(line, 1, p)
                            ' "device12" becomes "Term12", the default label when no better name
                            ' is found.
                            TermName = DeviceNamewDevice.Replace("device", "Term")
                            DeviceNamewDevice = TermName
                            IpAddress = line.Substring(p + 1)
                            OS = ""
                            ' CheckForCE result 0 gives the tag "XP", 1 gives "CE" and 2 leaves
                            ' the tag blank. Tagged entries show as Invalid when selected, so only
                            ' untagged entries can be registered.
                            If CheckForCE(DeviceNamewDevice.Replace("Term", "term")) = 0 Then
                                OS = "XP"
                            End If
                            If CheckForCE(DeviceNamewDevice.Replace("Term", "term")) = 1 Then
                                OS = "CE"
                            End If

                            ' Terminals whose winterm.ini is missing or whose ;tn line contains
                            ' "not" are left out of both lists.
                            If CheckForTN(DeviceNamewDevice.Replace("Term", "term")) Then
                                If tn <> "" Then
                                    DeviceNamewDevice = tn
                                Else
                                    ' DeviceNum is a string here and is compared and indexed as a
                                    ' number, so "12" selects slot 12 of the screens.sys list.
                                    If DeviceNum <= NumberOfTerminalsInScreensSys Then
                                        DeviceNamewDevice = TerminalNames(DeviceNum)
                                    End If
                                End If

                                ' Pads or cuts the name to 13 characters so the tag columns line
                                ' up; "Term5" gets 8 trailing spaces.
                                If DeviceNamewDevice.Length < 13 Then
                                    DeviceNamewDevice = DeviceNamewDevice + Space(13 - DeviceNamewDevice.Length)
                                ElseIf DeviceNamewDevice.Length >= 13 Then
                                    DeviceNamewDevice = Mid(DeviceNamewDevice, 1, 13)
                                End If
                                ' " (Term5) " is 9 characters and gets one more space to match the
                                ' 10 of " (Term12) ".
                                Dim mystring As String = " (Term" & DeviceNum & ") "
                                If mystring.Length = 9 Then
                                    mystring = mystring + " "
                                End If
                                ListBox1.Items.Add(DeviceNamewDevice + mystring + OS)
                                ListBoxIp.Items.Add(IpAddress)
                            End If
                        End If
                    End If

                Loop

            Catch myex
                ' A NullReferenceException is the normal end-of-file exit of the read loop, so
                ' only other errors are shown.
                If Not myex.ToString.StartsWith("System.NullReferenceException") Then MsgBox(myex.ToString)
            End Try
            sr.Close()

        End If
        Application.DoEvents()
        ' With nothing listed the user goes back to server address entry.
        If ListBox1.Items.Count = 0 Then
            ErrorBox("No valid terminals configured")
            GetServerIP()
            Exit Sub
        End If

        sf = 1
        ' The list takes the text box's place, 13 px shorter.
        ListBox1.Left = TextBox2.Left
        ListBox1.Top = TextBox2.Top
        ListBox1.Width = TextBox2.Width
        ListBox1.Height = TextBox2.Height - 13
        TextBox2.Hide()
        ListBox1.Show()
        benter.BringToFront()
        ListBox1.BringToFront()
        IpWindowl.BringToFront()
        IpWindowr.BringToFront()
        benter.Show()
        ListBox1.SelectedIndex = 0
        IpWindowl.Text = ListBox1.SelectedItem.ToString
        IpWindowl.Invalidate()
        IpWindowl.ForeColor = System.Drawing.Color.Blue
        IpWindowl.Invalidate()
        bsearch.Hide()
        bclear.Hide()
        If ListBox1.SelectedIndex = -1 Then
            ListBoxIp.SelectedIndex = 0
            ListBox1.SelectedIndex = 0
        End If
        ' Called directly so the address list, name box and octets follow the first entry even if
        ' setting SelectedIndex raised no event.
        ListBox1_SelectedIndexChanged(Nothing, Nothing)
        ListBox1.Focus()
    End Sub


    ''' <summary>
    ''' cred.reg holds the user name on its first line and the password on its second. They are
    ''' compared with the adapter key values, after their trailing NUL is stripped. A match just
    ''' closes the key. A mismatch writes the new pair, flushes and reboots the device, so the next
    ''' start maps the share with them. With no file nothing happens.
    ''' </summary>
    Public Sub CheckForNewCred(ByVal termnum As String)
        Dim credpath, passwrd, curuser, credUser, credPass As String
        credpath = HostServer & "\terms\" & termnum & "\cred.reg"
        If File.Exists(credpath) Then
            Dim sr As StreamReader = New StreamReader(credpath)
            Try
                OpenAdapterKey()
                curuser = Registry.QueryValueString(hKey, "UserName")
                ' Strips a trailing NUL character so the stored value can equal the plain text
                ' read from the file.
                If Mid(curuser, curuser.Length, 1) = Chr(0) Then
                    curuser = Mid(curuser, 1, curuser.Length - 1)
                End If
                passwrd = Registry.QueryValueString(hKey, "password")
                If Mid(passwrd, passwrd.Length, 1) = Chr(0) Then
                    passwrd = Mid(passwrd, 1, passwrd.Length - 1)
                End If
            Catch
                ' Missing values count as empty, so any non-empty file credentials are written and
                ' trigger the reboot.
                curuser = ""
                passwrd = ""
            End Try
            credUser = sr.ReadLine()
            credPass = sr.ReadLine()
            sr.Close()
            If credUser = curuser And credPass = passwrd Then
                result = Registry.CloseKey(hKey)
                Exit Sub
            Else
                result = Registry.SetValueString(hKey, "UserName", credUser)
                result = Registry.SetValueString(hKey, "Password", credPass)
                RegFlushKey(hKey)
                result = Registry.CloseKey(hKey)  'Close the existing key
                ReBootCE()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Reads winterm.ini twice. The first pass records the datpath and bmppath values and notes
    ''' whether pal_load_bmp_dir= appears. The second pass takes that value into BitMapdir. Values
    ''' are lowercased and taken from just after "=": "datpath=\data" gives "\data". True only for a
    ''' bitmap value longer than five characters, so "\bmp\x" (six) counts and "\bmp" does not. Both
    ''' loops end on the end-of-file exception.
    ''' </summary>
    Public Function CheckForBmpOverride(ByVal termnum As String) As Boolean
        Dim credpath, linelcase As String
        Dim ipaddresspos As Integer
        credpath = HostServer & "\terms\" & termnum & "\winterm.ini"
        Dim sr As StreamReader = New StreamReader(credpath)
        Dim boverride As Boolean = False

        If File.Exists(credpath) Then

            'Does pal_load_bmp_dir exist?
            Try
                Do
                    linelcase = LCase(sr.ReadLine())
                    If linelcase.StartsWith("datpath") Then
                        If linelcase.IndexOf("datpath") <> -1 Then
                            DatPath = Mid(linelcase, linelcase.IndexOf("=") + 2)
                        End If
                    End If
                    If linelcase.StartsWith("bmppath") Then
                        If linelcase.IndexOf("bmppath") <> -1 Then
                            BmpPath = Mid(linelcase, linelcase.IndexOf("=") + 2)
                        End If
                    End If
                    If linelcase.IndexOf("pal_load_bmp_dir=") <> -1 Then
                        boverride = True
                    End If
                Loop
            Catch e As Exception
                sr.Close()
            End Try
        End If
        'If pal_load_bmp_dir exists get the value
        If boverride Then
            sr = New StreamReader(credpath)
            Try

                Do
                    linelcase = LCase(sr.ReadLine())
                    If linelcase.IndexOf("pal_load_bmp_dir=") <> -1 Then
                        sr.Close()
                        ipaddresspos = linelcase.IndexOf("=")
                        BitMapdir = Mid(linelcase, ipaddresspos + 2)
                        If BitMapdir.Length > 5 Then
                            Return True
                        Else
                            Return False
                        End If
                    End If
                Loop
            Catch e As Exception
                sr.Close()
                Exit Function
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns 0, 1 or 2 from winterm.ini. Any line containing "480x272" sets 2, and later lines
    ''' cannot change it. Otherwise the last datpath line decides: containing "hard disk" gives 1,
    ''' anything else 0. A missing file returns 0. A missing terminal folder is reported but does
    ''' not stop the check.
    ''' </summary>
    Public Function CheckForCE(ByVal termnum As String) As Integer
        Dim Os As Integer
        Dim globalpath As String = HostServer & "\terms\" & termnum
        Dim credpath As String = HostServer & "\terms\" & termnum & "\winterm.ini"
        If Not Directory.Exists(globalpath) Then
            ErrorBox("Source directory " & globalpath & " not found,  Check directory structure.")
            IpWindowl.Show()
            IpWindowr.Show()
        End If

        If (File.Exists(credpath)) Then
            Dim linelcase As String
            Dim sr As StreamReader = New StreamReader(credpath)
            Try

                Do
                    linelcase = LCase(sr.ReadLine())
                    If linelcase.StartsWith("datpath") Then
                        If linelcase.IndexOf("hard disk") = -1 Then
                            If Os <> 2 Then
                                Os = 0
                            End If
                        Else
                            If Os <> 2 Then
                                Os = 1
                            End If

                        End If
                    End If
                    If linelcase.IndexOf("480x272") <> -1 Then
                        Os = 2
                    End If
                Loop
            Catch
            End Try
            sr.Close()
            Return Os
        Else
            Return Os
        End If
    End Function

    ''' <summary>
    ''' Clears tn, then looks for the first line that starts with ";tn" once lowercased and stripped
    ''' of spaces. A line containing "not" returns False. Otherwise tn is set to the text after "="
    ''' taken from the original line, keeping case and spaces: ";TN = Front Desk" gives " Front
    ''' Desk". If no such line is found, the read ends on the end-of-file exception and the result
    ''' is True with tn empty. A missing file returns False.
    ''' </summary>
    Public Function CheckForTN(ByVal termnum As String) As Boolean
        Dim credpath, tempfile, linelcase As String
        Dim ipaddresspos As Integer
        credpath = HostServer & "\terms\" & termnum & "\winterm.ini"
        tn = ""
        If File.Exists(credpath) Then
            Dim sr As StreamReader = New StreamReader(credpath)
            Try

                Do
                    tempfile = sr.ReadLine()
                    linelcase = LCase(tempfile)
                    'Remove all spaces
                    Dim p As Integer = 0
                    While p <> -1
                        p = linelcase.IndexOf(" ")
                        If p <> -1 Then
                            linelcase = linelcase.Remove(p, 1)
                        End If
                    End While
                    If linelcase.StartsWith(";tn") Then
                        sr.Close()
                        If linelcase.IndexOf("not") <> -1 Then Return False
                        'look for TN =
                        ipaddresspos = tempfile.IndexOf("=")
                        If ipaddresspos = -1 Then
                            Return True
                        End If
                        tn = Strings.Right(tempfile, tempfile.Length() - (ipaddresspos + 1))
                        Return True

                    End If

                Loop
            Catch
                sr.Close()
            End Try
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hides the keypad, Enter, Clear and Search; the gateway button and both address windows keep
    ''' their state.
    ''' </summary>
    Public Sub HideButtons()
        benter.Hide()
        bclear.Hide()
        b1.Hide()
        b2.Hide()
        b3.Hide()
        b4.Hide()
        b5.Hide()
        b6.Hide()
        b7.Hide()
        b8.Hide()
        b9.Hide()
        b0.Hide()
        bdot.Hide()
        bsearch.Hide()
        bce.Hide()
    End Sub

    ''' <summary>
    ''' Search is not included; ButtonEnterClick shows it separately once a server address is set.
    ''' </summary>
    Public Sub ShowButtons()
        benter.Show()
        bclear.Show()
        b1.Show()
        b2.Show()
        b3.Show()
        b4.Show()
        b5.Show()
        b6.Show()
        b7.Show()
        b8.Show()
        b9.Show()
        b0.Show()
        bdot.Show()
        bce.Show()

    End Sub

    Private Sub GetServerIP()
        ArrangeButtons()
        PictureBox3.Show()
        IpWindowl.Text = "Server IP"
        IpWindowl.ForeColor = System.Drawing.Color.LimeGreen
        IpWindowl.Invalidate()
        IpAddress = HostIP
        SipFlag = True
        TextBox2.Hide()
        IpWindowl.Show()
        IpWindowr.Show()
        IpParse(IpAddress)
        Ipcount = 9 + Len(Ip4)
        DisplayIPAddress()
        sf = 0
        Application.DoEvents()
        ShowButtons()
    End Sub

    Public Sub ClearIP()
        Ipcount = 0
        Ip1 = ""
        Ip2 = ""
        Ip3 = ""
        Ip4 = ""
        DisplayIPAddress()
    End Sub

    Public Sub ErrorBox(ByVal LabelString As String)
        MsgBox(LabelString, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' True only for a reply with status Success within 50 ms; an exception counts as no reply,
    ''' which the caller treats as a free address.
    ''' </summary>
    Private Function PingTest(ByVal ipaddress As String) As Boolean
        Dim p As OpenNETCF.Net.NetworkInformation.Ping = New OpenNETCF.Net.NetworkInformation.Ping()
        Dim pr As OpenNETCF.Net.NetworkInformation.PingReply = Nothing
        Try
            pr = p.Send(ipaddress, 50)
            If pr.Status.ToString = "Success" Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns "" on any lookup failure. The returned name can also be the address text itself,
    ''' which CheckForUpdate treats as unresolved.
    ''' </summary>
    Public Function IPToHostName(ByVal IPAddress As String) As String
        Dim IPHE As IPHostEntry

        Try
            IPHE = Dns.GetHostEntry(IPAddress)
            Return IPHE.HostName
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Keeps the first three octets and places the cursor at the start of the fourth, showing for
    ''' example "10.0.0.".
    ''' </summary>
    Public Sub DisplayPartialIP()
        Ip4 = ""
        Ipcount = 9
        DisplayIPAddress()
    End Sub

    ''' <summary>
    ''' Escape takes the same restart path as tapping PictureBox3, which does nothing while server
    ''' entry is active.
    ''' </summary>
    Private Sub TextBox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox2.KeyPress
        If e.KeyChar = ChrW(Keys.Escape) Then
            TextBox2.Text = "Restarting please wait ..."
            PictureBox3_MouseDown(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' A missing source folder shows an error and closes the form; callers check Visible to stop.
    ''' The target root is created before the recursive count.
    ''' </summary>
    Public Sub CountFiles(ByVal SourceDir As String, ByVal TargetDir As String)

        If Not Directory.Exists(SourceDir) Then
            ErrorBox("Source directory " & SourceDir & " not found,  Check directory structure above.")
            Close()
            Exit Sub
        End If
        'If the target doesn't exist, create it

        If Not Directory.Exists(TargetDir) Then
            Directory.CreateDirectory(TargetDir)
        End If
        RecursiveCountFiles(SourceDir, TargetDir, True, True)

    End Sub
    ''' <summary>
    ''' Mirrors the source folder tree under the target, creating folders while counting. A file is
    ''' queued when its last-write time differs from the target's by more than 60 seconds in either
    ''' direction. Source 10:00:00 against target 10:00:45 is 45 s and skipped; against 09:58:00 it
    ''' is 120 s and queued. If either time cannot be read, the file is queued anyway. thumbs.db is
    ''' skipped, and cred.reg is left to CheckForNewCred.
    ''' </summary>
    Private Sub RecursiveCountFiles(ByVal SourceDir As String, ByVal DestDir As String, ByVal fRecursive As Boolean, ByVal overWrite As Boolean)
        Dim DirList As String()
        Dim FileList As String()
        Dim endOfPrevDir As Integer
        Dim endOfPrevFile As Integer
        Dim dirName As String
        Dim fileName As String
        Dim i As Integer
        Dim SourceFileDate As DateTime = New DateTime()
        Dim TargetFileDate As DateTime = New DateTime()

        ' A trailing separator lets names be appended directly below.
        If SourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) = False Then
            SourceDir &= System.IO.Path.DirectorySeparatorChar
        End If

        If DestDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) = False Then
            DestDir &= System.IO.Path.DirectorySeparatorChar
        End If

        If fRecursive = True Then
            DirList = Directory.GetDirectories(SourceDir)

            For i = 0 To DirList.GetUpperBound(0)
                ' The part after the last slash or backslash is the folder name recreated under
                ' the target.
                endOfPrevDir = DirList(i).LastIndexOfAny("\/".ToCharArray())
                dirName = DirList(i).Substring(endOfPrevDir + 1, DirList(i).Length - (endOfPrevDir + 1))
                Directory.CreateDirectory(DestDir & dirName)
                RecursiveCountFiles(DirList(i), DestDir & dirName, fRecursive, overWrite)
            Next
        End If
        FileList = Directory.GetFiles(SourceDir)

        For i = 0 To FileList.GetUpperBound(0)

            endOfPrevFile = FileList(i).LastIndexOfAny("\/".ToCharArray())
            fileName = FileList(i).Substring(endOfPrevFile + 1, FileList(i).Length - (endOfPrevFile + 1))
            If LCase(fileName) <> "thumbs.db" Then
                If LCase(fileName) <> "cred.reg" Then
                    Try
                        FileTotal += 1
                        SourceFileDate = File.GetLastWriteTime(FileList(i))
                        TargetFileDate = File.GetLastWriteTime(DestDir & fileName)
                        If Math.Abs(DateDiff(DateInterval.Second, TargetFileDate, SourceFileDate)) > 60 Then
                            FilesToCopy.Add(FileList(i) + "," + DestDir & fileName)
                            FileUpdate += 1
                        End If
                    Catch ex As Exception
                        FilesToCopy.Add(FileList(i) + "," + DestDir & fileName)
                        FileUpdate += 1

                    End Try

                    Label5.Text = "Found   " & FileUpdate & " / " & FileTotal
                    Me.Refresh()
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the queued pairs in list order, overwriting targets and clearing their attributes
    ''' first so read-only files can be replaced. An access-denied copy is skipped silently but
    ''' still counted, so the progress bar still reaches 100. After each file, the text after " ="
    ''' is replaced by the remaining count.
    ''' </summary>
    Public Sub CopyFiles()
        Dim Dlim() As Char = New Char(0) {"\"c}
        Dim item, sourcefile, targetfile, targetfolder, sourcefolder, filename As String
        Dim i As Integer
        For Each item In FilesToCopy
            Application.DoEvents()
            ' The source is the text before the first comma and the target the text after it; Mid
            ' is 1-based, so IndexOf(",") + 2 starts just past the comma.
            sourcefile = Mid(item, 1, item.IndexOf(","))
            targetfile = Mid(item, item.IndexOf(",") + 2)
            filename = Mid(sourcefile, sourcefile.LastIndexOfAny(Dlim) + 2)
            sourcefolder = Mid(sourcefile, 1, sourcefile.LastIndexOfAny(Dlim))
            ' Files from \windows jump past the label update only; they are still copied at cp3.
            If LCase(sourcefolder) = "\windows" Then
                GoTo cp3
            End If
            targetfolder = Mid(targetfile, 1, targetfile.LastIndexOfAny(Dlim))
            Application.DoEvents()
            Label5.Text = sourcefolder & vbCrLf & targetfolder & vbCrLf & filename
cp3:
            Try
                If File.Exists(targetfile) Then File.SetAttributes(targetfile, FileAttributes.Normal)
                File.Copy(sourcefile, targetfile, True)

            Catch e As System.UnauthorizedAccessException
            End Try
            FileCount -= 1
            UpdateProgress(NumberOfFilesToCopy, FileCount)
            i = TextBox2.Text.IndexOf(" =")
            ' Keeps the text up to and including "= " and appends the new count, for example
            ' "Files left to copy = 11".
            TextBox2.Text = Mid(TextBox2.Text, 1, i + 3) & FileCount
        Next
        TextBox2.Text = TextBox2.Text + vbCrLf
    End Sub

    ''' <summary>
    ''' Keeps ListBoxIp on the same index and loads that address into the octets with the cursor at
    ''' 12, so digits are ignored and only "ce" edits. The name box shows the first 12 characters of
    ''' the entry, or "Invalid" when it carries an XP or CE tag, which ButtonEnterClick refuses.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ClearIP()
        ListBoxIp.SelectedIndex = ListBox1.SelectedIndex
        Dim temp As String = ListBox1.SelectedItem.ToString
        If temp.IndexOf("XP") <> -1 Or temp.IndexOf("CE") <> -1 Then
            IpWindowl.Text = "Invalid"
        Else
            IpWindowl.Text = Mid(ListBox1.SelectedItem.ToString, 1, 12)
        End If
        IpWindowl.Invalidate()
        IpAddress = ListBoxIp.SelectedItem.ToString
        IpParse(IpAddress)
        Ipcount = 12
        DisplayIPAddress()
        ListBox1.Focus()

    End Sub

    ''' <summary>
    ''' Shows a red message box centred on the screen, blocks for five seconds and then disposes it;
    ''' on a 272 px wide screen the 272 px box sits at left 0.
    ''' </summary>
    Public Sub PostError(ByVal message As String)
        Dim ErrorDisp As New TextBox()
        ErrorDisp.WordWrap = True
        ErrorDisp.Parent = Me
        ErrorDisp.Font = New Font("tahoma", 16, FontStyle.Regular)
        ErrorDisp.Width = 272
        ErrorDisp.Height = 200
        ErrorDisp.BackColor = Color.Red
        ErrorDisp.ForeColor = Color.Black
        ErrorDisp.Left = (ScreenWidth / 2) - (ErrorDisp.Width / 2)
        ErrorDisp.Top = (ScreenHeight / 2) - (ErrorDisp.Height / 2)
        ErrorDisp.Text = message
        ErrorDisp.Show()
        ErrorDisp.BringToFront()
        Application.DoEvents()
        Wait(5)
        ErrorDisp.Dispose()

    End Sub

    ''' <summary>
    ''' Sleeps the calling thread, here the UI thread, so the screen does not repaint during the
    ''' wait.
    ''' </summary>
    Public Sub Wait(ByVal seconds As Integer)
        Thread.Sleep(seconds * 1000)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        IpWindowr.Text = ipaddr1
        IpWindowr.Invalidate()

    End Sub
    ''' <summary>
    ''' Drops old mappings, then reads the adapter's stored credentials. It retries mapping
    ''' HostServer\sc as host1 100 times, or 500 when both credentials are stored. Success means
    ''' spcwin.ini appears under \network\host1, not that MapDrive returned. Errors containing ":
    ''' 53" or "NoNetwork" retry, while any other error closes the form and returns "". If every try
    ''' fails, the credentials are asked for on Form3, up to 500 tries are made as host3, and only
    ''' credentials entered there are saved.
    ''' </summary>
    Private Function LogonToServer(ByVal host As String) As String
        Dim message As String
        Dim complete As Boolean = False
        Dim increment As Integer = 0
        Dim Tries As Integer = 100
        Dim tempstring As String
        tempstring = TextBox2.Text
        Try
            ' Disconnect throws when the name is not mapped; that is expected and ignored.
            OpenNETCF.Net.Network.Disconnect("host1", True)
        Catch ex As Exception

        End Try

        Try
            OpenNETCF.Net.Network.Disconnect("host2", True)
        Catch ex As Exception

        End Try

        Try
            OpenNETCF.Net.Network.Disconnect("host3", True)
        Catch ex As Exception

        End Try
        UserName = ""
        PassWord = ""
        OpenAdapterKey()
        UserName = Registry.QueryValueString(hKey, "username")
        PassWord = Registry.QueryValueString(hKey, "password")
        result = Registry.CloseKey(hKey)
        If UserName <> "" And PassWord <> "" Then
            Tries = 500
        End If
        For i As Integer = 1 To Tries
cp0:
            ' The shown attempt number adds the ": 53" failures on top of the loop counter.
            TextBox2.Text = tempstring & "  " & CStr(i + increment)
            Try
                OpenNETCF.Net.Network.MapDrive(IntPtr.Zero, HostServer & "\sc", "host1", UserName, PassWord)
            Catch e As Exception
                message = e.ToString
                If message.IndexOf(": 53") <> -1 Then
                    increment += 1
                    GoTo cp1
                ElseIf message.IndexOf("NoNetwork") <> -1 Then
                    GoTo cp1
                Else
                    MsgBox(e.ToString)
                    Close()
                    Return ""
                End If

            End Try
cp1:
            If File.Exists("\network\host1\spcwin.ini") Then
                ' Assigning the function name sets the return value before the jump to cp4.
                LogonToServer = "\network\host1"
                GoTo cp4
            Else
                Try
                    OpenNETCF.Net.Network.Disconnect("host1", True)
                Catch ex As Exception

                End Try

            End If
        Next
        ' Each call blocks until its value is filled in, then the second mapping loop uses the new
        ' pair.
        Keypad1()
        Keypad2()

        complete = True
        For i As Integer = 1 To 500
            TextBox2.Text = tempstring & "  " & CStr(i)

            Try
                OpenNETCF.Net.Network.MapDrive(IntPtr.Zero, HostServer & "\sc", "host3", UserName, PassWord)
            Catch e As Exception
                message = e.ToString
                If message.IndexOf("NoNetwork") <> -1 Then
                    GoTo cp2
                Else
                    MsgBox(e.ToString)
                    Close()
                    Return ""
                End If

            End Try
cp2:
            If File.Exists("\network\host3\spcwin.ini") Then
                LogonToServer = "\network\host3"
                GoTo cp4
            Else
                Try
                    OpenNETCF.Net.Network.Disconnect("host3", True)
                Catch ex As Exception

                End Try
            End If

        Next
        ErrorBox("\SC SHARED DIRECTORY NOT FOUND, Program will exit")
        Close()
        Return ""

cp4:
        TextBox2.Text = tempstring
        ' complete is set only after the keypad prompts, so credentials read from the registry are
        ' not written back.
        If complete = True Then
            OpenAdapterKey()
            result = Registry.SetValueString(hKey, "UserName", UserName)  'Save the username and password used into the registry
            result = Registry.SetValueString(hKey, "Password", PassWord)
            result = Registry.CloseKey(hKey)  'Close the existing key
        End If
    End Function

    ''' <summary>
    ''' Clears UserName and then spins on DoEvents until something else sets it to non-empty text.
    ''' Form3 is given the current name as a starting value, and storloc 1 marks the user name
    ''' field. "~~~" comes back as an empty name.
    ''' </summary>
    Public Sub Keypad1()
        Form3.TextBox1.Text = UserName
        Form3.TextBox1.SelectionStart = 99
        Form3.Label1.Text = "Enter the Username"
        Form3.TextBox1.Focus()
        Form3.Show()
        storloc = 1     'Stores value for location in virtual keyboard
        UserName = ""
        Do While (UserName = "")
            Application.DoEvents()
        Loop
        If UserName = "~~~" Then
            UserName = ""
        End If
    End Sub
    ''' <summary>
    ''' Same wait as Keypad1 for PassWord, with storloc 2; "~~~" comes back as an empty password.
    ''' </summary>
    Public Sub Keypad2()
        Form3.TextBox1.Text = PassWord
        Form3.TextBox1.SelectionStart = 99
        Form3.Label1.Text = "Enter the Password (case sensitive)"
        Form3.TextBox1.Focus()
        Form3.Show()
        storloc = 2     'Stores value for location in virtual keyboard
        PassWord = ""
        Do While (PassWord = "")
            Application.DoEvents()
        Loop
        If PassWord = "~~~" Then
            PassWord = ""
        End If
    End Sub


    ''' <summary>
    ''' Rebinds the adapter found in Main so it reloads the TCP/IP values just written to the
    ''' registry.
    ''' </summary>
    Public Sub Rebind()
        wzc.Rebind()
    End Sub

    Public Sub IpParse(ByVal iptemp As String)
        Dim i As Integer
        i = InStr(1, iptemp, ".", vbTextCompare)
        Ip1 = Mid(iptemp, 1, i - 1)
        iptemp = Mid(iptemp, i + 1)
        i = InStr(1, iptemp, ".", vbTextCompare)
        Ip2 = Mid(iptemp, 1, i - 1)
        iptemp = Mid(iptemp, i + 1)
        i = InStr(1, iptemp, ".", vbTextCompare)
        Ip3 = Mid(iptemp, 1, i - 1)
        Ip4 = Mid(iptemp, i + 1)
    End Sub

    ''' <summary>
    ''' Opens the adapter's TCP/IP key into hKey; the caller must close it with Registry.CloseKey.
    ''' </summary>
    Public Sub OpenAdapterKey()
        hKey = Registry.OpenKey(Registry.RootKey.HKEY_LOCAL_MACHINE, "Comm\" & NicInUse & "\Parms\TCPIP")
    End Sub

#Region "Mouse Move and Down"


    ''' <summary>
    ''' Restart path, ignored during server entry. It clears the stored terminal address so the next
    ''' start asks again, then hides every control and shows a restarting message. If the restart
    ''' executable in \windows exists it is started with the argument "restart", and the form closes
    ''' either way.
    ''' </summary>
    Private Sub PictureBox3_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox3.MouseDown
        Const HKEY_LOCAL_MACHINE As Integer = &H80000002

        If SipFlag = True Then
            Exit Sub
        End If

        RegKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("software\norvora\pal")
        RegKey.SetValue("ipaddress", "")
        RegKey.Close()
        RegFlushKey(HKEY_LOCAL_MACHINE)  'Flush the local machine key, thereby flushing the registry
        bgateway.Hide()
        Label5.Hide()
        ProgressBar2.Hide()
        ListBox1.Hide()
        HideButtons()
        PictureBox3.Hide()
        PictureBox3.Enabled = False
        PictureBox16.Hide()
        TextBox2.Hide()
        IpWindowl.Text = "Restarting"
        IpWindowl.ForeColor = System.Drawing.Color.Red
        IpWindowr.Text = "Please wait ..."
        IpWindowl.Invalidate()
        IpWindowr.Invalidate()
        Me.Refresh()
        If File.Exists("\windows\pal hh.exe") Then
            System.Diagnostics.Process.Start("\windows\pal hh.exe", "restart")
        End If
        Close()
        Exit Sub

    End Sub

#End Region

    ''' <summary>
    ''' Fills TerminalNames from screens.sys on the mapped share: slot 0 gets the count and slots
    ''' 1..N the station names, so NumberOfTerminalsInScreensSys also bounds valid device numbers.
    ''' </summary>
    Public Sub GetTerminalNamesFromScreensSys()
        Dim rdcscreens As New clsPELLAVANScreens
        rdcscreens.SetScreensPath(HostServer & "\screens.sys")
        Dim ndex As Long
        TerminalNames.Clear()

        NumberOfTerminalsInScreensSys = rdcscreens.GetNumberOfTerminalStations

        TerminalNames.Add(NumberOfTerminalsInScreensSys)
        For ndex = 1 To NumberOfTerminalsInScreensSys
            TerminalNames.Add(rdcscreens.GetTerminalStationName(ndex))
        Next

    End Sub

    ''' <summary>
    ''' Stops the timer after its first tick.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
    End Sub

    ''' <summary>
    ''' Deletes the folder and everything below it; returns False instead of throwing on any
    ''' failure.
    ''' </summary>
    Public Function DeleteDirectory(ByVal FullPath As String) As Boolean

        Dim myDirectoryInfo As New DirectoryInfo(FullPath)
        Try
            myDirectoryInfo.Delete(True)
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Different sizes return False at once. Otherwise the source is copied into \xtempx and both
    ''' files are read byte by byte until a mismatch or end of file (-1). Equal only when both end
    ''' together, so 65 against 66 gives -1 and False.
    ''' </summary>
    Private Function CompareFiles(ByVal sf As String, ByVal df As String, ByVal fn As String) As Boolean
        Dim infiles1, infiles2 As FileInfo
        infiles1 = New FileInfo(sf)
        infiles2 = New FileInfo(df)
        If infiles1.Length <> infiles2.Length Then Return False
        Dim fs1, fs2 As FileStream
        If Not Directory.Exists("\xtempx") Then
            Directory.CreateDirectory("\xtempx")
        End If
        File.Copy(sf, "\xtempx\" & fn, True)
        fs1 = New FileStream("\xtempx\" & fn, FileMode.Open)
        fs2 = New FileStream(df, FileMode.Open)
        Dim byte1, byte2 As Integer

        Do
            byte1 = fs1.ReadByte()
            byte2 = fs2.ReadByte()
        Loop While byte1 = byte2 And byte1 <> -1

        fs1.Close()
        fs2.Close()
        Return (byte1 - byte2) = 0
    End Function

    ''' <summary>
    ''' Asks only when the local program exists: Yes returns True, No closes the form. Without the
    ''' program it returns False and does not ask.
    ''' </summary>
    Private Function CheckPosiRun(ByVal location As String) As Boolean
        If File.Exists("\sc\positerm.exe") Then
            Dim result As Integer
            result = MsgBox(location & " could not be accessed." & _
            vbCrLf & "Start POSI anyway?", MsgBoxStyle.YesNo, "Error")
            If result = vbYes Then
                Return True
            Else
                Application.DoEvents()
                Close()
            End If
        End If
    End Function

    ''' <summary>
    ''' Fixed 272x480 layout. PictureBox2 is centred inside PictureBox1: top = 240 - 186 - 5 = 49
    ''' and left = 136 - 125 = 11. PictureBox3 is placed at the top-right corner using the real
    ''' screen width. Resetting DrawButtonFlag lets the following DrawButtons call do its one-time
    ''' setup.
    ''' </summary>
    Private Sub ScreenSetup()

        Width = 272
        Height = 480

        TextBox2.Left = 20
        TextBox2.Top = 115
        TextBox2.Width = 217
        TextBox2.Height = 255

        PictureBox1.Top = 0
        PictureBox1.Left = 0
        PictureBox1.Width = 272
        PictureBox1.Height = 480

        PictureBox2.Width = 250
        PictureBox2.Height = 372
        PictureBox2.Top = (PictureBox1.Height / 2) - (PictureBox2.Height / 2) - 5
        PictureBox2.Left = (PictureBox1.Width / 2) - (PictureBox2.Width / 2)

        PictureBox3.Left = ScreenWidth - PictureBox3.Width
        PictureBox3.Top = 0

        PictureBox16.Top = 0
        PictureBox16.Left = 0
        Label5.Left = TextBox2.Left + 10
        ProgressBar2.Left = Label5.Left
        Label5.Top = 285
        ProgressBar2.Top = Label5.Top + Label5.Height + 5
        Label5.BringToFront()
        ProgressBar2.BringToFront()

        If PictureBox4.Visible = True Then
            PictureBox4.Hide()
            PictureBox2.Show()
        End If

        DrawButtonFlag = True
        ArrangeButtons()
    End Sub
End Class
