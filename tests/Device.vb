Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The device stand-in for the tests: a device registry seeded from stubs/device, a power supply,
''' a radio file and a shares folder, each in a fresh folder per test.
''' </summary>
Friend Module Device
    Public ReadOnly Seed As String = FindSeed()
    Public Home As String
    ' What the program's event handlers threw, which WinForms would otherwise only print.
    Public ReadOnly Crashes As New List(Of Exception)
    ' Mono takes the registry's folder once, so one folder serves the whole run.
    Private ReadOnly RegistryFolder As String = Path.Combine(Path.GetTempPath(), "device-registry-" & Guid.NewGuid().ToString("N"))

    Private Function FindSeed() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(folder, "stubs", "device"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return Path.Combine(folder, "stubs", "device")
    End Function

    ''' <summary>
    ''' A new device: the seed registry, AC power at 100 %, the seed radio file, no shares.
    ''' </summary>
    Public Sub Reset()
        Static hooked As Boolean
        If Not hooked Then AddHandler Application.ThreadException, Sub(sender, e) Crashes.Add(e.Exception)
        hooked = True
        Crashes.Clear()
        Home = Path.Combine(Path.GetTempPath(), "device-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Home)
        If Directory.Exists(RegistryFolder) Then Directory.Delete(RegistryFolder, True)
        Copy(Path.Combine(Seed, "registry"), RegistryFolder)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", RegistryFolder)
        Environment.SetEnvironmentVariable("DEVICE_POWER_SUPPLY", Path.Combine(Home, "power"))
        Environment.SetEnvironmentVariable("DEVICE_RADIO", Path.Combine(Home, "radio"))
        Environment.SetEnvironmentVariable("DEVICE_SHARES", Path.Combine(Home, "shares"))
        File.Copy(Path.Combine(Seed, "radio"), Path.Combine(Home, "radio"))
        Directory.CreateDirectory(Path.Combine(Home, "shares"))
        SetPower(True, 100)
        ' 001's battery pictures, opened by the path the code names from the folder it runs in.
        Environment.CurrentDirectory = Home
        For percent As Integer = 0 To 100 Step 5
            Using picture As New Bitmap(1, 1)
                picture.Save(Path.Combine(Home, "\windows\battery icons\bat" & percent.ToString("00") & ".png"))
            End Using
        Next
        Dim backlight As RegistryKey = Registry.CurrentUser.CreateSubKey("controlpanel\backlight")
        backlight.SetValue("acbacklightlevel", 3)
        backlight.Close()
    End Sub

    Private Sub Copy(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each f As String In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(source)
            Copy(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Public Sub SetPower(ByVal onAc As Boolean, ByVal percent As Integer)
        Dim power As String = Path.Combine(Home, "power")
        Directory.CreateDirectory(Path.Combine(power, "AC"))
        Directory.CreateDirectory(Path.Combine(power, "BAT0"))
        File.WriteAllText(Path.Combine(power, "AC", "type"), "Mains")
        File.WriteAllText(Path.Combine(power, "AC", "online"), If(onAc, "1", "0"))
        File.WriteAllText(Path.Combine(power, "BAT0", "type"), "Battery")
        File.WriteAllText(Path.Combine(power, "BAT0", "capacity"), CStr(percent))
    End Sub

    Public Sub SetRadio(ByVal ParamArray lines() As String)
        File.WriteAllLines(Path.Combine(Home, "radio"), lines)
    End Sub

    Public Function ReadValue(ByVal root As RegistryKey, ByVal key As String, ByVal name As String) As Object
        Dim k As RegistryKey = root.OpenSubKey(key)
        If k Is Nothing Then Return Nothing
        ReadValue = k.GetValue(name)
        k.Close()
    End Function

    Public Function Rotation() As String
        Return ReadValue(Registry.LocalMachine, "system\gdi\rotation", "angle") & "/" & ReadValue(Registry.LocalMachine, "system\gdi\rotation", "autorotate")
    End Function

    Public Sub WriteValue(ByVal root As RegistryKey, ByVal key As String, ByVal name As String, ByVal value As Object)
        Dim k As RegistryKey = root.CreateSubKey(key)
        k.SetValue(name, value)
        k.Close()
    End Sub

    ''' <summary>
    ''' Calls a member of the program's own code, private ones too.
    ''' </summary>
    Public Function Run(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static
        Dim type As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Try
            Return type.GetMethod(name, flags).Invoke(If(TypeOf target Is Type, Nothing, target), args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Reads a field or property of the program's own code, such as a form's control.
    ''' </summary>
    Public Function Field(ByVal target As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        Dim member As FieldInfo = target.GetType().GetField(name, flags)
        If member IsNot Nothing Then Return member.GetValue(target)
        Return target.GetType().GetProperty(name, flags).GetValue(target, Nothing)
    End Function
End Module

''' <summary>
''' Answers the program's message boxes in turn, as the user would, and keeps their texts.
''' </summary>
Friend Class Prompts
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly answers As Queue(Of DialogResult)
    Private WithEvents poll As New Timer

    Public Sub New(ByVal ParamArray answers() As DialogResult)
        Me.answers = New Queue(Of DialogResult)(answers)
        poll.Interval = 20
        poll.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles poll.Tick
        For Each box As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            If box.GetType().Name = "MessageBoxForm" AndAlso box.Visible Then
                Seen.Add(CStr(Field(box, "msgbox_text")))
                box.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.OK)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        poll.Dispose()
    End Sub
End Class

''' <summary>
''' A form of the program's under test; at the end its timers stop before it is disposed, so that
''' no tick runs on into the next test.
''' </summary>
Friend Class Running
    Implements IDisposable

    Public ReadOnly Form As Form

    Public Sub New(ByVal form As Form)
        Me.Form = form
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each member As Reflection.FieldInfo In Form.GetType().GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If member.FieldType Is GetType(Timer) Then CType(member.GetValue(Form), Timer).Stop()
        Next
        Form.Dispose()
        If Device.Crashes.Count > 0 Then Throw New Exception("The program threw", Device.Crashes(0))
    End Sub
End Class
