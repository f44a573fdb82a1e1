Imports System.IO
Imports Xunit

''' <summary>
''' clsPELLAVANScreens reads a screens.sys.
''' </summary>
Public Class ScreensTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test writes its screens.sys into its own
    ''' temporary folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>
    ''' A screens.sys with 3 terminals, 2 prep printers and 1 other device.
    ''' </summary>
    Private Function Screens(ByVal version As Byte) As Object
        Dim data(9000) As Byte
        ' The tests expect version byte 178 to read as "5.11" and 177 as "5.20".
        data(0) = version
        ' Devices are numbered on from 1 across these three counts: terminals 1 to 3, prep
        ' printers 4 and 5, and the other device 6.
        data(2) = 3
        data(3) = 2
        data(4) = 1
        Dim names() As String = {"Front", "Bar", "Patio", "Grill", "Fry", "Office"}
        For n As Integer = 1 To names.Length
            ' Names fill 20-byte slots starting at 4588 for device 1, so "Fry" (n = 5) lands at
            ' 4668 and "Office" at 4688.
            Text.Encoding.ASCII.GetBytes(names(n - 1)).CopyTo(data, 4588 - 20 + 20 * n)
        Next
        data(8661) = 1              ' pole display at terminal 1
        data(206) = 1               ' printer at terminal 2
        data(3067) = 1              ' the byte before the prep printers' locations
        data(3068) = 2              ' prep printer 4 at terminal 2
        data(3069) = 2              ' prep printer 5 at terminal 2
        Text.Encoding.ASCII.GetBytes("123").CopyTo(data, 2191)
        ' Written with a trailing backslash, which GetMirrorPath is expected to drop.
        Text.Encoding.ASCII.GetBytes("\Storage\Mirror\").CopyTo(data, 7440)
        data(1183) = 57
        data(1184) = 48
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(Path.Combine(folder, "screens.sys"), data)
        ' The class is looked up by name and created with nonPublic True, so a non-public
        ' constructor works; held as Object, every call on it is late-bound.
        Dim reader As Object = Activator.CreateInstance(GetType(SmartDeviceProject1.PrevInstance).Assembly.GetType("SmartDeviceProject1.clsPELLAVANScreens"), True)
        reader.SetScreensPath(Path.Combine(folder, "screens.sys"))
        Return reader
    End Function

    <Fact>
    Public Sub ReadsAScreensSys()
        Dim reader As Object = Screens(178)
        Assert.Equal("5.11", reader.GetScreensVersion())
        ' One array compares all three counts in a single assertion.
        Assert.Equal(New Long() {3, 2, 1}, New Long() {reader.GetNumberOfTerminalStations(), reader.GetNumberOfPrepPrinters(), reader.GetNumberOfOtherDevices()})
        Assert.Equal("Bar", reader.GetTerminalStationName(2))
        Assert.Equal("Fry", reader.GetPrepPrinterName(5))
        Assert.Equal("Office", reader.GetOtherDeviceName(6))
        Assert.True(reader.GetPoleDisplayLocation(1))
        Assert.Equal("Front", reader.GetPoleDisplayLocationName(1))
        Assert.Null(reader.GetPoleDisplayLocationName(2))
        Assert.True(reader.GetTerminalPrinterLocation(2))
        Assert.Equal("Bar", reader.GetTerminalPrinterLocationName(2))
        ' Prep printer 4's location 2 is terminal 2, so printer 5's location name is "Bar".
        Assert.Equal(2L, reader.GetPrepPrinterLocation(4))
        Assert.Equal("Bar", reader.GetPrepPrinterLocationName(5))
        ' Both printers at terminal 2 are listed by name and number, joined by CRLF.
        Assert.Equal("Grill (4)" & vbCrLf & "Fry (5)", reader.GetPrepPrintersAttached(2))
        Assert.Equal("12345", reader.GetStoreNumber())
        Assert.Equal(123L, reader.GetManagersPassword())
        Assert.Equal("\Storage\Mirror", reader.GetMirrorPath())
        Assert.True(reader.GetDedicatedPosdrvr())
    End Sub

    <Fact>
    Public Sub ReadsVersion520AndRefusesWhatIsOutOfRange()
        Dim reader As Object = Screens(177)
        Assert.Equal("5.20", reader.GetScreensVersion())
        ' Past each range the getters give Nothing, False or 0, since only 3 terminals and prep
        ' printers 4 and 5 exist.
        Assert.Null(reader.GetTerminalStationName(4))
        Assert.Null(reader.GetPrepPrinterName(6))
        Assert.False(reader.GetPoleDisplayLocation(4))
        Assert.Equal(0L, reader.GetPrepPrinterLocation(9))
        ' The last terminal is no prep printer, and the last prep printer no other device.
        Assert.Equal(0L, reader.GetPrepPrinterLocation(3))
        Assert.Null(reader.GetPrepPrinterName(3))
        Assert.Null(reader.GetPrepPrinterLocationName(3))
        Assert.Null(reader.GetOtherDeviceName(5))
    End Sub

    <Fact>
    Public Sub APathInAnyCaseIsReadAndAMissingFileGivesErrors()
        Dim reader As Object = Screens(178)
        ' The same file named in capitals still gives the count of 3.
        reader.SetScreensPath(Path.Combine(folder, "SCREENS.SYS"))
        Assert.Equal(3L, reader.GetNumberOfTerminalStations())
        File.Delete(Path.Combine(folder, "screens.sys"))
        reader.SetScreensPath(Path.Combine(folder, "screens.sys"))
        ' With the file gone, the numeric getters give -1 and the store number gives the text
        ' "-1".
        Assert.Equal(-1L, reader.GetNumberOfTerminalStations())
        Assert.Equal("-1", reader.GetStoreNumber())
    End Sub
End Class
