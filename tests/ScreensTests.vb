Imports System.IO
Imports Xunit

''' <summary>
''' Job P9: clsPELLAVANScreens reads a screens.sys.
''' </summary>
Public Class ScreensTests
    <Fact>
    Public Sub ReadsAScreensSys()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim data(9000) As Byte
        data(0) = 178
        data(2) = 2
        File.WriteAllBytes(Path.Combine(folder, "screens.sys"), data)
        Dim screens As Object = Activator.CreateInstance(GetType(SmartDeviceProject1.PrevInstance).Assembly.GetType("SmartDeviceProject1.clsPELLAVANScreens"), True)
        screens.SetScreensPath(Path.Combine(folder, "screens.sys"))
        Assert.Equal("5.11", screens.GetScreensVersion())
        Assert.Equal(2L, screens.GetNumberOfTerminalStations())
    End Sub
End Class
