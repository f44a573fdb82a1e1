Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' 002 BWUpdate: Module1.Main runs on a thread for a few cycles while the test
''' reads the device registry.
''' </summary>
Public Class BWUpdateTests
    Implements IDisposable

    ''' <summary>
    ''' Runs Module1.Main, which loops until aborted. It is created for each test, but each test
    ''' starts it only after setting up the registry, power and radio for the first cycle.
    ''' </summary>
    Private ReadOnly updater As Thread
    Private ReadOnly helperLog As String

    Public Sub New()
        Device.Reset()
        ' \windows\wifi.exe stands in for the device's helper: it records how it was started.
        helperLog = Path.Combine(Device.Home, "wifi.log")
        Directory.CreateDirectory("/windows")
        ' Each start of the helper appends one line holding its arguments joined by spaces. So the
        ' log's line count is the number of starts, and a line such as "0 0" is what it was given.
        File.WriteAllText("/windows/wifi.exe", "#!/bin/sh" & vbLf & "echo ""$*"" >> " & helperLog & vbLf)
        Process.Start("chmod", "+x /windows/wifi.exe").WaitForExit()
        ' Module1 is found by string through the assembly of a public type, and Main is looked up
        ' with both visibilities.
        Dim main As Reflection.MethodInfo = GetType(BWUpdate.SYSTEM_POWER_STATUS_EX2).Assembly.GetType("BWUpdate.Module1").GetMethod("Main", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
        ' What the loop throws ends it, and the test then finds no new readings.
        updater = New Thread(Sub()
                                 Try
                                     main.Invoke(Nothing, Nothing)
                                 Catch ex As Reflection.TargetInvocationException
                                 End Try
                             End Sub)
        ' A background thread does not keep the test process alive if Dispose never stops it.
        updater.IsBackground = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopped while it sleeps between cycles, so that no registry key is left open.
        Do While updater.IsAlive AndAlso (updater.ThreadState And ThreadState.WaitSleepJoin) = 0
            Thread.Sleep(5)
        Loop
        ' Abort interrupts the sleep, and Join waits for the thread to finish, so it cannot write
        ' into the registry or helper log of the next test's fresh device.
        updater.Abort()
        updater.Join()
    End Sub

    Private Function Value(ByVal key As String, ByVal name As String) As String
        Return CStr(Device.ReadValue(Registry.LocalMachine, key, name))
    End Function

    ''' <summary>
    ''' Waits up to two cycles for the value.
    ''' </summary>
    Private Sub AwaitValue(ByVal expected As String, ByVal key As String, ByVal name As String)
        ' Polls every 100 ms until the value matches or 3.5 s pass. The final Assert reads the
        ' value once more, so a timeout fails showing the last value read.
        Dim deadline As Date = Now.AddSeconds(3.5)
        Do Until Value(key, name) = expected Or Now > deadline
            Thread.Sleep(100)
        Loop
        Assert.Equal(expected, Value(key, name))
    End Sub

    Private Function HelperStarts() As String()
        ' Always waits the full 3.5 s so the program has had time to start the helper; no log file
        ' means it was never started.
        Thread.Sleep(3500)
        If Not File.Exists(helperLog) Then Return New String() {}
        Return File.ReadAllLines(helperLog)
    End Function

    <Fact>
    Public Sub WritesTheBatteryReadings()
        ' Set before Start so the very first cycle reads AC power at 55 %; the switch to battery
        ' at 40 % must then show within the following cycles.
        Device.SetPower(True, 55)
        updater.Start()
        AwaitValue("1", "software\norvora\battery", "oncharge")
        AwaitValue("55", "software\norvora\battery", "chargelevel")
        Device.SetPower(False, 40)
        AwaitValue("0", "software\norvora\battery", "oncharge")
        AwaitValue("40", "software\norvora\battery", "chargelevel")
    End Sub

    <Fact>
    Public Sub BatteryReadingsStayWhenThePowerCallFails()
        Device.WriteValue(Registry.LocalMachine, "software\norvora\battery", "chargelevel", "77")
        ' Removing the folder that DEVICE_POWER_SUPPLY names makes every power reading fail. The
        ' wifi level of 80 shows that cycles still ran, and the seeded chargelevel of 77 must
        ' survive them.
        Directory.Delete(Path.Combine(Device.Home, "power"), True)
        updater.Start()
        AwaitValue("80", "software\norvora\wifi", "wifisignallevel")
        Assert.Equal("77", Value("software\norvora\battery", "chargelevel"))
    End Sub

    <Fact>
    Public Sub WritesTheAssociatedAccessPointsLevelByStrengthClass()
        updater.Start()
        ' Each reading falls in one ten-decibel class of SignalStrength and is written as 20 per
        ' class above NoSignal. For example, -65 is at least -70 but below -60, so it is Good and
        ' 60; -95 is below -90, so it is 0. The Office point at -40 never counts, since only the
        ' associated POS does.
        For Each reading As String() In New String()() {
                New String() {"-45", "100"}, New String() {"-55", "80"}, New String() {"-65", "60"},
                New String() {"-75", "40"}, New String() {"-85", "20"}, New String() {"-95", "0"}}
            Device.SetRadio("adapter GSPI86861", "associated POS", "ap 11 -40 WPApsk WpaPsk Office", "ap 6 " & reading(0) & " WPA2psk Wpa2Psk POS")
            AwaitValue(reading(1), "software\norvora\wifi", "wifisignallevel")
        Next
        ' With no association nothing is written and the old level stays.
        Device.SetRadio("adapter GSPI86861", "ap 6 -45 WPA2psk Wpa2Psk POS")
        Thread.Sleep(3500)
        ' The old level is the 0 written for -95 on the loop's last pass.
        Assert.Equal("0", Value("software\norvora\wifi", "wifisignallevel"))
    End Sub

    <Fact>
    Public Sub StartsTheWifiHelperWhileThePowerOverrideIsOn()
        ' With the override on and the seed's driver key, each start of the helper must have been
        ' given "0 0".
        Device.WriteValue(Registry.LocalMachine, "software\norvora\wifi", "PowerOverride", 1)
        updater.Start()
        Dim starts() As String = HelperStarts()
        Assert.NotEmpty(starts)
        Assert.All(starts, Sub(line) Assert.Equal("0 0", line))
    End Sub

    <Fact>
    Public Sub AMissingDriverKeyCountsAsMultipleDtimZero()
        Device.WriteValue(Registry.LocalMachine, "software\norvora\wifi", "PowerOverride", 1)
        ' Removing Parms takes multipledtim with it. Waiting for chargelevel 55 shows the loop
        ' kept running without that key before the log is checked.
        Registry.LocalMachine.DeleteSubKeyTree("Comm\GSPI86861\Parms")
        Device.SetPower(True, 55)
        updater.Start()
        AwaitValue("55", "software\norvora\battery", "chargelevel")
        Assert.Empty(HelperStarts())
    End Sub

    <Fact>
    Public Sub WifiHelperStaysOffWithMultipleDtimZero()
        Device.WriteValue(Registry.LocalMachine, "software\norvora\wifi", "PowerOverride", 1)
        ' A multipledtim of 0 keeps the helper off even though the override is on.
        Device.WriteValue(Registry.LocalMachine, "Comm\GSPI86861\Parms", "multipledtim", 0)
        updater.Start()
        Assert.Empty(HelperStarts())
    End Sub

    <Fact>
    Public Sub AMissingWifiKeyCountsAsNoOverride()
        ' Nothing is written to the wifi key here, so the seed registry alone decides, and the
        ' helper must not start.
        updater.Start()
        Assert.Empty(HelperStarts())
    End Sub
End Class
