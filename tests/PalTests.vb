Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' 003 PAL, the PosiTerm App Loader, against a share made in the shares
''' folder: \\localhost\sc stands for the server at 127.0.0.1.
''' </summary>
Public Class PalTests
    ''' <summary>
    ''' Every type and form of the loader is reached through this assembly, found from PrevInstance.
    ''' </summary>
    Private ReadOnly program As Reflection.Assembly = GetType(SmartDeviceProject1.PrevInstance).Assembly
    Private ReadOnly share As String
    ''' <summary>
    ''' The TCP/IP key of the adapter that NewLoader names as NicInUse, where the tests find
    ''' HostIPAddr, IPAddress, UserName and Password.
    ''' </summary>
    Private Const Tcpip As String = "Comm\GSPI86861\Parms\TCPIP"
    ''' <summary>
    ''' Log that the fake positerm.exe appends "started" to, one line per launch; it is absent until
    ''' the first launch.
    ''' </summary>
    Private ReadOnly started As String

    Public Sub New()
        Device.Reset()
        started = Path.Combine(Device.Home, "positerm.started")
        ' /sc is where the program copies the terminal's files, so one left by an earlier test
        ' would hide a missing copy.
        If Directory.Exists("/sc") Then Directory.Delete("/sc", True)
        share = Path.Combine(Device.Home, "shares", "localhost", "sc")
        ' Device6 is written with spaces around the equals sign; both Term5 and Term6 must still
        ' appear in the search.
        Write("spcwin.ini", "[Devices]" & vbCrLf & "Device5=127.0.0.5" & vbCrLf & "Device6 = 127.0.0.6" & vbCrLf)
        Dim screens(9000) As Byte
        screens(0) = 178
        screens(2) = 6
        ' Writes "Station n" into 20-byte slots, n = 1 at byte 4588 up to n = 6 at byte 4688. The
        ' search lists term6, which has no TN line, as "Station 6".
        For n As Integer = 1 To 6
            Text.Encoding.ASCII.GetBytes("Station " & n).CopyTo(screens, 4588 - 20 + 20 * n)
        Next
        File.WriteAllBytes(Path.Combine(Directory.CreateDirectory(share).FullName, "screens.sys"), screens)
        ' term5 has the " Handheld" name and a size line, while term6 has only a datpath on the
        ' hard disk. CheckForCETellsTheTerminalKind expects 2 and 1 for them, and the search marks
        ' only term6 as CE.
        Write("terms/term5/winterm.ini", ";TN = Handheld" & vbCrLf & "Size=480x272" & vbCrLf & "datpath=\sc\dat" & vbCrLf & "bmppath=\sc\bmp" & vbCrLf)
        Write("terms/term5/term.cfg", "5")
        Write("terms/term6/winterm.ini", "datpath=\hard disk\dat" & vbCrLf)
        ' A script in termhh takes the place of the terminal program; chmod makes it runnable, so
        ' each launch leaves a line in the started log.
        Write("terms/termhh/positerm.exe", "#!/bin/sh" & vbLf & "echo started >> " & started & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(share, "terms/termhh/positerm.exe")).WaitForExit()
        ' One file in each of dathh and bmphh, which a successful update must bring to /sc/dat and
        ' /sc/bmp.
        Write("dat/dathh/menu.dat", "menu")
        Write("bmp/bmphh/logo.bmp", "logo")
    End Sub

    Private Sub Write(ByVal name As String, ByVal text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(share, name)))
        File.WriteAllText(Path.Combine(share, name), text)
    End Sub

    Private Function Adapter(ByVal name As String) As String
        Return CStr(Device.ReadValue(Registry.LocalMachine, Tcpip, name))
    End Function


    ''' <summary>
    ''' A form created directly, as the rules' tests use it, on this device's adapter.
    ''' </summary>
    Private Function NewLoader() As Form
        ' Created without Main, so nothing is mapped. HostServer points straight at the share
        ' folder, and wzc takes the radio's first adapter, which needs a radio file with an
        ' adapter line or the index fails.
        Dim loader As Form = Activator.CreateInstance(program.GetType("SmartDeviceProject1.Form1"))
        loader.GetType().GetField("NicInUse").SetValue(loader, "GSPI86861")
        loader.GetType().GetField("HostServer").SetValue(loader, share)
        loader.GetType().GetField("wzc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(loader, OpenNETCF.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()(0))
        Return loader
    End Function

    ''' <summary>
    ''' Runs Form1.Main as the user starts it; each step acts on the loader's window in turn, one
    ''' at a time, while the program runs, and then the loader is closed; without steps the program
    ''' is left to end by itself. Returns once the program has ended.
    ''' </summary>
    Private Sub RunMain(ByVal ParamArray steps() As Action(Of Form))
        ' Steps run one per tick of a 30 ms timer, and only once the loader is visible.
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim busy As Boolean = False
        Using driver As New Timer
            driver.Interval = 30
            AddHandler driver.Tick,
                Sub()
                    Dim loader As Form = RunningLoader()
                    If busy OrElse loader Is Nothing OrElse Not loader.Visible Then Return
                    ' busy stops re-entry. A step that shows a message box runs a nested message
                    ' loop in which this timer keeps ticking, and without the flag the next step
                    ' would run inside the first.
                    busy = True
                    ' When the steps are used up the loader is closed, which ends Main; with no
                    ' steps given it is never closed here.
                    If pending.Count > 0 Then pending.Dequeue()(loader) Else If steps.Length > 0 Then loader.Close()
                    busy = False
                End Sub
            driver.Start()
            ' Each start is a new process on the device: fresh default forms.
            SmartDeviceProject1.My.MyProject.Forms.Form1 = Nothing
            SmartDeviceProject1.My.MyProject.Forms.Form3 = Nothing
            ' Invoked on the Type, so Main runs as a static call and blocks here until its message
            ' loop ends, while driver keeps acting on the window.
            Device.Run(program.GetType("SmartDeviceProject1.Form1"), "Main")
        End Using
        ' An exception from an event handler only lands in Device.Crashes, so it is raised here to
        ' fail the test.
        If Device.Crashes.Count > 0 Then Throw New Exception("The program threw", Device.Crashes(0))
    End Sub

    Private Function RunningLoader() As Form
        ' Matched by assembly as well as by name, since the battery monitor's form is also named
        ' Form1.
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Assembly Is program AndAlso f.GetType().Name = "Form1")
    End Function

    ''' <summary>
    ''' RunMain, where a hang is put right from another thread after the given seconds, so that the
    ''' program goes on and the test fails instead of hanging.
    ''' </summary>
    Private Sub RunMainWithin(ByVal seconds As Integer, ByVal rescue As Action, ByVal ParamArray steps() As Action(Of Form))
        Dim ended As New Threading.ManualResetEvent(False)
        ' The watchdog waits on ended for the given seconds and runs rescue on its own thread only
        ' if Main has not returned by then. A Nothing rescue leaves a hang in place.
        Dim watchdog As New Threading.Thread(Sub() If Not ended.WaitOne(seconds * 1000) AndAlso rescue IsNot Nothing Then rescue())
        watchdog.Start()
        Try
            RunMain(steps)
        Finally
            ' Set in Finally so the watchdog wakes at once even when RunMain throws; Join keeps a
            ' late rescue from running into the next test.
            ended.Set()
            watchdog.Join()
        End Try
    End Sub

    ''' <summary>
    ''' The register address saved by an earlier start, and the server address as the keypad's Enter
    ''' saved it.
    ''' </summary>
    Private Sub SaveAddresses(ByVal register As String, ByVal server As String)
        Device.WriteValue(Registry.LocalMachine, "software\norvora\pal", "ipaddress", register)
        ' OpenKey gives an integer handle, 0 when the key is missing, and CloseKey must follow its
        ' use.
        Dim key As Integer = SmartDeviceProject1.Module1.Registry.OpenKey(SmartDeviceProject1.Module1.Registry.RootKey.HKEY_LOCAL_MACHINE, Tcpip)
        SmartDeviceProject1.Module1.Registry.SetValueString(key, "HostIPAddr", server)
        SmartDeviceProject1.Module1.Registry.CloseKey(key)
    End Sub

    ''' <summary>
    ''' Answers Form3 as the clerk does, once for each entry, keeping its questions; onPassword runs
    ''' when the password is asked for.
    ''' </summary>
    Private Function Logon(ByVal prompts As List(Of String), ByVal onPassword As Action) As Timer
        ' Polls every 100 ms for a visible Form3. Button1 hides it again, so each showing is
        ' answered once, and the caller's disposal of the returned timer ends the polling.
        Dim entering As New Timer
        entering.Interval = 100
        AddHandler entering.Tick,
            Sub()
                Dim entry As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "Form3" AndAlso f.Visible)
                If entry Is Nothing Then Return
                Dim question As String = CType(Device.Field(entry, "Label1"), Label).Text
                prompts.Add(question)
                ' onPassword runs before the answer goes in, so a test can change the share
                ' between the two entries.
                If question.StartsWith("Enter the Password") Then onPassword()
                ' The password gets "secret" and any other question "clerk"; these are what the
                ' credential asserts look for in the adapter key.
                CType(Device.Field(entry, "TextBox1"), TextBox).Text = If(question.StartsWith("Enter the Password"), "secret", "clerk")
                CType(Device.Field(entry, "Button1"), Button).PerformClick()
            End Sub
        entering.Start()
        Return entering
    End Function

    Private Shared Sub Keys(ByVal loader As Form, ByVal ParamArray keys() As String)
        ' ClearIP comes first, so each call types into an empty address window.
        Device.Run(loader, "ClearIP")
        For Each key As String In keys
            ' IpConfig is public and takes one key at a time, as a keypad press would.
            loader.GetType().GetMethod("IpConfig").Invoke(loader, New Object() {key})
        Next
    End Sub

    Private Shared Function Window(ByVal loader As Form, ByVal name As String) As String
        Return CType(Device.Field(loader, name), Control).Text
    End Function

    Private Sub EnterServer(ByVal loader As Form)
        Keys(loader, "1", "2", "7", "0", ".", "0", ".", "1")
        Device.Run(loader, "ButtonEnterClick", Nothing, Nothing)
    End Sub

    Private Sub Search(ByVal loader As Form)
        Device.Run(loader, "ButtonSearchClick", Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub StartsOnTheWirelessAdapterAndPutsTheDeviceBackOnClose()
        Dim during As String = ""
        ' host2 is mapped before the start and must be gone after close, so closing the loader
        ' must remove that mapping too.
        OpenNETCF.Net.Network.MapDrive(IntPtr.Zero, "\\localhost\sc", "host2", "", "")
        ' Records, while the loader runs, the rotation, the wifi PowerOverride value and the
        ' title: 90/0, 1 and the v0.4 title, then 0/1 and 0 after close.
        RunMain(Sub(loader) during = Device.Rotation() & " " & CStr(Device.ReadValue(Registry.LocalMachine, "software\norvora\wifi", "PowerOverride")) & " " & loader.Text)
        Assert.Equal("90/0 1 PAL - PosiTerm App Loader  v0.4", during)
        Assert.Equal("0/1", Device.Rotation())
        Assert.Equal(0, Device.ReadValue(Registry.LocalMachine, "software\norvora\wifi", "PowerOverride"))
        Assert.False(Directory.Exists("/network/host2"))

        ' Without the radio file there is no adapter, so the start must end with the one set-up
        ' message.
        File.Delete(Path.Combine(Device.Home, "radio"))
        Using answers As New Prompts()
            RunMain()
            Assert.Equal(New String() {"Wireless adapter not set up correctly"}, answers.Seen.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub KeypadEditsTheServerAndGatewayAddresses()
        Using answers As New Prompts(), running As New Running(NewLoader())
            Dim loader As Form = running.Form
            ' The leading dot is dropped, and a dot follows the third digit of an octet, so
            ' 1921681 gives 192.168.1. Then ce removes the 0 of 20, and 5 makes 25.
            Keys(loader, ".", "1", "9", "2", "1", "6", "8", "1", ".", "2", "0", "ce", "5")
            Assert.Equal("192.168.1.25", Window(loader, "IpWindowr"))
            ' 224 is refused as a first octet, 256 and 300 as later ones. The window shows 10.0.
            ' after the last refusal, so the whole refused octet is dropped.
            Keys(loader, "2", "2", "4")
            Keys(loader, "1", "0", ".", "2", "5", "6")
            Keys(loader, "1", "0", ".", "0", ".", "3", "0", "0")
            Assert.Equal(New String() {"Must be between 1-223", "Must be between 0-255", "Must be between 0-255"}, answers.Seen.ToArray())
            Assert.Equal("10.0.", Window(loader, "IpWindowr"))

            loader.GetType().GetField("SipFlag").SetValue(loader, True)
            ' The gateway button switches the window to gateway entry; Enter then stores gatewayip
            ' and switches the label back to Server IP.
            Device.Run(loader, "ButtonGatewayClick", Nothing, Nothing)
            Assert.Equal("Gateway IP", Window(loader, "IpWindowl"))
            Keys(loader, "1", "0", ".", "0", ".", "0", ".", "2", "5", "4")
            Device.Run(loader, "ButtonEnterClick", Nothing, Nothing)
            Assert.Equal("10.0.0.254", Device.Field(loader, "gatewayip"))
            Assert.Equal("Server IP", Window(loader, "IpWindowl"))
        End Using
    End Sub

    <Fact>
    Public Sub FindsTheTerminalsThenUpdatesAndLaunches()
        Dim register As String = "", listed() As String = Nothing, listBack As Color
        ' Steps in order: enter the server, read the label and HostIPAddr, search, read the list,
        ' then press Enter, which picks Term5.
        RunMain(AddressOf EnterServer,
                Sub(loader) register = Window(loader, "IpWindowl") & " " & Adapter("HostIPAddr"),
                AddressOf Search,
                Sub(loader)
                    listed = CType(Device.Field(loader, "ListBox1"), ListBox).Items.Cast(Of Object)().Select(Function(item) CStr(item)).ToArray()
                    listBack = CType(Device.Field(loader, "ListBox1"), ListBox).BackColor
                End Sub,
                Sub(loader) Device.Run(loader, "ButtonEnterClick", Nothing, Nothing))
        Assert.Equal("Register IP 127.0.0.1", register)
        ' Each entry pads the terminal name and adds the folder name; only term6 ends in CE.
        Assert.Equal(New String() {" Handheld     (Term5)  ", "Station 6     (Term6 ) CE"}, listed)
        ' Every row is readable: the list does not take the form's black.
        Assert.NotEqual(Color.Black.ToArgb(), listBack.ToArgb())
        ' Choosing Term5 saves its Device5 address both as the register address and as the
        ' adapter's IPAddress, trimmed of trailing NULs before comparing.
        Assert.Equal("127.0.0.5", Device.ReadValue(Registry.LocalMachine, "software\norvora\pal", "ipaddress"))
        Assert.Equal("127.0.0.5", Adapter("IPAddress").TrimEnd(Chr(0)))
        ' positerm.exe comes from termhh, winterm.ini and term.cfg from term5, and the dat and bmp
        ' files from dathh and bmphh, all into /sc.
        For Each copied As String In New String() {"/sc/positerm.exe", "/sc/winterm.ini", "/sc/term.cfg", "/sc/dat/menu.dat", "/sc/bmp/logo.bmp"}
            Assert.True(File.Exists(copied), copied)
        Next
        ' The launch is a separate process, so its line in the log can land after Main returns.
        Threading.Thread.Sleep(300)
        Assert.Equal(New String() {"started"}, File.ReadAllLines(started))

        ' With the saved address the next start goes straight to the update and launch, with
        ' the window on screen while the update runs.
        File.Delete("/sc/term.cfg")
        Dim onScreen As Boolean = False
        ' With the saved address, Show updates, launches and disposes the form before it returns.
        ' watch can tick only while that work pumps messages, and it records whether the window
        ' was ever mapped.
        Using running As New Running(NewLoader()), watch As New Timer
            ' Mono's record of whether a window is mapped on the X screen.
            Dim hwnd As Reflection.MethodInfo = GetType(Form).Assembly.GetType("System.Windows.Forms.Hwnd").GetMethod("ObjectFromHandle")
            watch.Interval = 10
            AddHandler watch.Tick, Sub() onScreen = onScreen OrElse (running.Form.IsHandleCreated AndAlso CBool(Device.Field(hwnd.Invoke(Nothing, New Object() {running.Form.Handle}), "mapped")))
            watch.Start()
            running.Form.Show()
            Assert.True(running.Form.IsDisposed)
        End Using
        Assert.True(onScreen)
        Assert.True(File.Exists("/sc/term.cfg"))
        Threading.Thread.Sleep(300)
        ' Two lines: one launch for each run.
        Assert.Equal(2, File.ReadAllLines(started).Length)
    End Sub

    <Fact>
    Public Sub AnUnchangedRegisterAddressOnTheKeypadKeepsTheFiles()
        ' The adapter already has 127.0.0.5 from an earlier update.
        Directory.CreateDirectory("/sc")
        File.WriteAllText("/sc/keep.dat", "kept")
        RunMain(AddressOf EnterServer,
                Sub(loader)
                    Keys(loader, "1", "2", "7", "0", ".", "0", ".", "5")
                    Device.Run(loader, "ButtonEnterClick", Nothing, Nothing)
                End Sub)
        Assert.True(File.Exists("/sc/keep.dat"))
        Threading.Thread.Sleep(300)
        Assert.Equal(New String() {"started"}, File.ReadAllLines(started))
    End Sub

    <Fact>
    Public Sub ATerminalMissingFromSpcwinEndsTheProgram()
        SaveAddresses("127.0.0.7", "127.0.0.1")
        EndsWith("IP Address not found in spcwin.ini, Program will exit", Nothing)
    End Sub

    <Fact>
    Public Sub AServerWithoutAHostNameEndsTheProgram()
        ' 127.0.0.9 has no name: its lookup answers with the address itself.
        SaveAddresses("127.0.0.5", "127.0.0.9")
        ' A hang, once rescued, goes on to the share under either name.
        Process.Start("ln", "-s localhost " & Path.Combine(Device.Home, "shares", "127.0.0.9")).WaitForExit()
        ' The rescue runs on the watchdog thread and sets the public HostIP to 127.0.0.1.
        EndsWith("Server Not Found, Check the IP address", Sub() RunningLoader().GetType().GetField("HostIP").SetValue(RunningLoader(), "127.0.0.1"))
    End Sub

    <Fact>
    Public Sub AMissingSourceFolderEndsTheUpdate()
        ' Without dathh the update stops. The message shows the share mapped as \network\host1,
        ' and the rotation must still be restored.
        Directory.Delete(Path.Combine(share, "dat", "dathh"), True)
        SaveAddresses("127.0.0.5", "127.0.0.1")
        EndsWith("Source directory \network\host1\dat\dathh not found,  Check directory structure above.", Nothing)
        Assert.Equal("0/1", Device.Rotation())
    End Sub

    ''' <summary>
    ''' Starts the program, which shows this one message and ends without launching the terminal.
    ''' </summary>
    Private Sub EndsWith(ByVal message As String, ByVal rescue As Action)
        ' Twenty seconds pass before the rescue; exactly this message must be seen, and the
        ' started log must never have been written.
        Using answers As New Prompts()
            RunMainWithin(20, rescue)
            Assert.Equal(New String() {message}, answers.Seen.ToArray())
        End Using
        Assert.False(File.Exists(started))
    End Sub

    <Fact>
    Public Sub AsksForTheShareCredentialsWhenTheShareShowsNothing()
        ' Without spcwin.ini the share looks empty, which makes the program ask for credentials.
        ' The password step writes a short spcwin.ini so the retry finds Device5.
        File.Delete(Path.Combine(share, "spcwin.ini"))
        Dim prompts As New List(Of String)
        Using Logon(prompts, Sub() Write("spcwin.ini", "Device5=127.0.0.5" & vbCrLf))
            RunMain(AddressOf EnterServer, AddressOf Search)
        End Using
        Assert.Equal(New String() {"Enter the Username", "Enter the Password (case sensitive)"}, prompts.ToArray())
        ' The entered credentials are kept in the adapter key.
        Assert.Equal("clerk", Adapter("UserName"))
        Assert.Equal("secret", Adapter("Password"))
    End Sub

    <Fact>
    Public Sub AShareThatIsNotThereEndsItsLogonTriesToo()
        Dim away As String = share & ".away"
        ' Moving the share away makes MapDrive fail as a missing network path. It comes back when
        ' the password is asked, or from the rescue if that never happens.
        Directory.Move(share, away)
        Dim prompts As New List(Of String)
        Using Logon(prompts, Sub() Directory.Move(away, share))
            RunMainWithin(20, Sub() If Directory.Exists(away) Then Directory.Move(away, share), AddressOf EnterServer, AddressOf Search)
        End Using
        ' Exactly one username question and one password question are asked.
        Assert.Equal(New String() {"Enter the Username", "Enter the Password (case sensitive)"}, prompts.ToArray())
    End Sub

    <Fact>
    Public Sub RestartClearsTheSavedAddressAndStartsTheRestarter()
        Device.WriteValue(Registry.LocalMachine, "software\norvora\pal", "ipaddress", "127.0.0.5")
        Directory.CreateDirectory("/windows")
        ' A fake restarter overwrites the started log with its arguments; the space in its name
        ' needs quoting for chmod.
        File.WriteAllText("/windows/pal hh.exe", "#!/bin/sh" & vbLf & "echo ""$*"" > " & started & vbLf)
        Process.Start("chmod", "+x ""/windows/pal hh.exe""").WaitForExit()
        Using running As New Running(NewLoader())
            Dim loader As Form = running.Form
            loader.GetType().GetField("SipFlag").SetValue(loader, False)
            ' A tap on the restart picture must hide or dispose the loader, clear the saved
            ' register address to an empty string, and start the restarter with "restart".
            Device.Run(loader, "PictureBox3_MouseDown", Nothing, Nothing)
            Assert.True(loader.IsDisposed OrElse Not loader.Visible)
        End Using
        Assert.Equal("", Device.ReadValue(Registry.LocalMachine, "software\norvora\pal", "ipaddress"))
        ' The restarter is a separate process, so its output is awaited; the script is then
        ' removed so later tests cannot start it.
        Threading.Thread.Sleep(500)
        File.Delete("/windows/pal hh.exe")
        Assert.Equal("restart", File.ReadAllText(started).Trim())
    End Sub

    <Fact>
    Public Sub CheckForCETellsTheTerminalKind()
        Write("terms/term7/winterm.ini", "datpath=\sc\dat" & vbCrLf)
        Using answers As New Prompts(), running As New Running(NewLoader())
            ' Held as Object, so the calls below bind late to Form1's public members by name.
            Dim loader As Object = running.Form
            ' term5 gives 2, term6 gives 1, term7 (a datpath with no size line) gives 0, and the
            ' missing term9 gives 0. Exactly one of the four calls shows a message box.
            Assert.Equal(2, loader.CheckForCE("term5"))
            Assert.Equal(1, loader.CheckForCE("term6"))
            Assert.Equal(0, loader.CheckForCE("term7"))
            Assert.Equal(0, loader.CheckForCE("term9"))
            Assert.Equal(1, answers.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub CheckForTNReadsTheTerminalName()
        Write("terms/term7/winterm.ini", "x=1" & vbCrLf & "; TN not used" & vbCrLf)
        Using running As New Running(NewLoader())
            Dim loader As Object = running.Form
            ' The text after the equals sign of ";TN = Handheld" is kept with its space. term6 has
            ' no TN line yet is expected True with an empty tn, while term7's "; TN not used" and
            ' the missing term9 give False.
            Assert.True(loader.CheckForTN("term5"))
            Assert.Equal(" Handheld", loader.tn)
            Assert.True(loader.CheckForTN("term6"))
            Assert.Equal("", loader.tn)
            Assert.False(loader.CheckForTN("term7"))
            Assert.False(loader.CheckForTN("term9"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckForBmpOverrideReadsThePaths()
        Write("terms/term7/winterm.ini", "DatPath=\SC\Data" & vbCrLf & "pal_load_bmp_dir=\bmp\front" & vbCrLf)
        Write("terms/term8/winterm.ini", "pal_load_bmp_dir=\bmp" & vbCrLf)
        Using running As New Running(NewLoader())
            Dim loader As Object = running.Form
            ' term5 has no override, so it gives False, with DatPath and BmpPath from its own ini.
            ' term7 gives True with its values lower-cased, \SC\Data as \sc\data. term8's override
            ' of plain \bmp gives False.
            Assert.False(loader.CheckForBmpOverride("term5"))
            Assert.Equal("\sc\dat|\sc\bmp", loader.DatPath & "|" & loader.BmpPath)
            Assert.True(loader.CheckForBmpOverride("term7"))
            Assert.Equal("\sc\data|\bmp\front", loader.DatPath & "|" & loader.BitMapdir)
            Assert.False(loader.CheckForBmpOverride("term8"))
        End Using
    End Sub

    <Fact>
    Public Sub CountFilesTakesNewerFilesButNotThumbsOrCredentials()
        ' thumbs.db and cred.reg in the source must never be chosen.
        Write("terms/term5/thumbs.db", "x")
        Write("terms/term5/cred.reg", "x")
        Directory.CreateDirectory("/sc")
        File.WriteAllText("/sc/term.cfg", "5")
        ' The local term.cfg is 50 s newer than the share's, so it is left; the local winterm.ini
        ' is 2 minutes old, so it is taken. Entries are comma-separated, and the file name of the
        ' second part is compared.
        File.SetLastWriteTime("/sc/term.cfg", File.GetLastWriteTime(Path.Combine(share, "terms/term5/term.cfg")).AddSeconds(50))
        File.WriteAllText("/sc/winterm.ini", "old")
        File.SetLastWriteTime("/sc/winterm.ini", Now.AddMinutes(-2))
        Using running As New Running(NewLoader())
            Dim loader As Object = running.Form
            loader.CountFiles(Path.Combine(share, "terms", "term5"), "\sc")
            Dim chosen() As String = CType(loader.FilesToCopy, ArrayList).Cast(Of String)().Select(Function(item) Path.GetFileName(item.Split(","c)(1))).ToArray()
            Assert.Equal(New String() {"winterm.ini"}, chosen)
        End Using
    End Sub

    <Fact>
    Public Sub CheckForNewCredRewritesTheCredentials()
        ' cred.reg holds the username on its first line and the password on its second.
        Write("terms/term5/cred.reg", "clerk" & vbCrLf & "secret" & vbCrLf)
        Using running As New Running(NewLoader())
            Dim loader As Object = running.Form
            loader.CheckForNewCred("term5")
            Assert.Equal("clerk", Adapter("UserName"))
            Assert.Equal("secret", Adapter("Password"))
        End Using
    End Sub

    <Fact>
    Public Sub RegistryWrappersShareTheDeviceRegistry()
        Dim root As SmartDeviceProject1.Module1.Registry.RootKey = SmartDeviceProject1.Module1.Registry.RootNameToValue("HKEY_LOCAL_MACHINE")
        Device.WriteValue(Registry.LocalMachine, "software\norvora\test", "Name", "till")
        Dim disposition As SmartDeviceProject1.Module1.Registry.KeyDisposition
        ' CreateKey on an existing key reports that it opened it. Key paths and value names match
        ' regardless of case, as NAME finds Name.
        Dim key As Integer = SmartDeviceProject1.Module1.Registry.CreateKey(root, "Software\Norvora\Test", "", disposition)
        Assert.Equal(SmartDeviceProject1.Module1.Registry.KeyDisposition.REG_OPENED_EXISTING_KEY, disposition)
        ' QueryValueString returns the text with a trailing NUL, while a string set with a
        ' trailing NUL reads back without it through the framework registry.
        Assert.Equal("till" & Chr(0), SmartDeviceProject1.Module1.Registry.QueryValueString(key, "NAME"))
        SmartDeviceProject1.Module1.Registry.SetValueInteger(key, "count", 7)
        SmartDeviceProject1.Module1.Registry.SetValueBinary(key, "bytes", New Byte() {1, 2, 3})
        SmartDeviceProject1.Module1.Registry.SetValueString(key, "text", "abc" & Chr(0))
        Assert.True(SmartDeviceProject1.Module1.Registry.SetValueString(key, "empty", ""))
        ' CloseKey succeeds and sets the caller's handle to 0.
        Assert.True(SmartDeviceProject1.Module1.Registry.CloseKey(key))
        Assert.Equal(0, key)
        Assert.Equal(7, Device.ReadValue(Registry.LocalMachine, "software\norvora\test", "count"))
        Assert.Equal(New Byte() {1, 2, 3}, Device.ReadValue(Registry.LocalMachine, "software\norvora\test", "bytes"))
        Assert.Equal("abc", Device.ReadValue(Registry.LocalMachine, "software\norvora\test", "text"))
        Assert.Equal("", Device.ReadValue(Registry.LocalMachine, "software\norvora\test", "empty"))
        key = SmartDeviceProject1.Module1.Registry.OpenKey(root, "software\norvora\test")
        Assert.Equal(7, SmartDeviceProject1.Module1.Registry.QueryValueInteger(key, "Count"))
        ' A missing integer value reads as 0, and opening a missing key gives handle 0.
        Assert.Equal(0, SmartDeviceProject1.Module1.Registry.QueryValueInteger(key, "missing"))
        Assert.Equal(New Byte() {1, 2, 3}, SmartDeviceProject1.Module1.Registry.QueryValueBinary(key, "bytes"))
        SmartDeviceProject1.Module1.Registry.CloseKey(key)
        Assert.Equal(0, SmartDeviceProject1.Module1.Registry.OpenKey(root, "software\norvora\none"))
        ' DisConnect of a name that was never mapped returns 2250.
        Assert.Equal(2250, SmartDeviceProject1.Module1.Registry.DisConnect("host9"))

        ' The first check reports no instance and the second reports one, so after one check later
        ' checks see an instance running; ReBootCE returns 1.
        Assert.False(SmartDeviceProject1.PrevInstance.IsInstanceRunning())
        Assert.True(SmartDeviceProject1.PrevInstance.IsInstanceRunning())
        Assert.Equal(1, SmartDeviceProject1.Module2.ReBootCE())
    End Sub
End Class
