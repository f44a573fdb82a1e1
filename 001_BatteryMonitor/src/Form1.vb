' Shows a full-screen battery gauge on a Windows CE device while it runs on AC power, and hides it
' when the device is unplugged. A timer polls GetSystemPowerStatusEx. On the first AC tick it
' saves the screen rotation registry values, then ShowMe forces its own rotation and raises a
' topmost 272x480 window with an image and a percentage. When AC drops, the saved rotation is
' written back and the form hides. GetRotationFlag and ShowMeFlag make the save, restore and show
' steps run once per plug-in. The AC backlight level is lowered at load and restored only on exit.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Sequential layout keeps the fields in declaration order to match the native status structure.
''' Because it is a class, the native call receives a reference to this instance and fills its
''' fields.
''' </summary>
<StructLayout(LayoutKind.Sequential)> _
Public Class SYSTEM_POWER_STATUS_EX
    ''' <summary>
    ''' Per Win32, 1 means on AC and 0 means off AC; the timer tests exactly these two values.
    ''' </summary>
    Public ACLineStatus As Byte
    Public BatteryFlag As Byte
    ''' <summary>
    ''' Per Win32, 0 to 100, or 255 when unknown. 255 matches no case in getimage, so the image
    ''' stays as it was.
    ''' </summary>
    Public BatteryLifePercent As Byte
    Public Reserved1 As Byte
    Public BatteryLifeTime As Int32
    Public BatteryFullLifeTime As Int32
    Public Reserved2 As Byte
    Public BackupBatteryFlag As Byte
    Public BackupBatteryLifePercent As Byte
    Public Reserved3 As Byte
    Public BackupBatteryLifeTime As Int32
    Public BackupBatteryFullLifeTime As Int32
End Class

Public Class Form1

    Dim version As String = "v0.3"

    Dim RegKey As RegistryKey
    ''' <summary>
    ''' The user's AC backlight level read at load. It is written back only in the exit path of
    ''' TextBox1_GotFocus.
    ''' </summary>
    Dim ACBackLightLevel As Integer
    ''' <summary>
    ''' Demo counter, stepped once per tick and wrapped from 101 back to 0.
    ''' </summary>
    Dim x As Integer = 0
    ''' <summary>
    ''' Autorotate and angle hold the rotation values saved before ShowMe overwrites them, and they
    ''' are restored from here.
    ''' </summary>
    Dim Remain, Autorotate, angle As Integer
    ''' <summary>
    ''' 0 is normal. 2 bypasses the AC checks and redisplays Remain. Any other nonzero value shows x
    ''' as the text.
    ''' </summary>
    Dim DemoMode As Integer = 0

    ''' <summary>
    ''' Bucket of the bitmap now shown, so getimage reloads the file only when the bucket changes.
    ''' </summary>
    Dim lastimage As Integer
    ''' <summary>
    ''' True means rotation has not been saved for the current AC session, or has already been
    ''' restored.
    ''' </summary>
    Dim GetRotationFlag As Boolean = True
    ''' <summary>
    ''' True means the next AC tick must call ShowMe; ShowMe clears it and the unplug path sets it
    ''' again.
    ''' </summary>
    Dim ShowMeFlag As Boolean = True


    Private status As New SYSTEM_POWER_STATUS_EX

    ''' <summary>
    ''' Index of the extended window style, used with GetWindowLong and SetWindowLong.
    ''' </summary>
    Const EXSTYLE As Int32 = -20
    Const WS_EX_NOANIMATION As Int32 = &H4000000

    Const SWP_SHOWWINDOW As Int32 = &H40


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        NoTaskbarName()
    End Sub

    Public Declare Function FindWindow Lib "coredll.dll" Alias "FindWindow" (ByVal classname As IntPtr, ByVal name As String) As IntPtr

    Private Declare Function SetWindowPos Lib "coredll.dll" Alias "SetWindowPos" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As Int32, ByVal X As Int32, ByVal Y As Int32, ByVal cx As Int32, ByVal cy As Int32, ByVal uFlags As Int32) As Boolean

    ''' <summary>
    ''' Returns nonzero on success; the timer only acts on a result of 1.
    ''' </summary>
    <DllImport("coredll", EntryPoint:="GetSystemPowerStatusEx")> _
    Private Shared Function GetSystemPowerStatusEx(ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) As UInt32
    End Function

    Public Declare Sub SetWindowLong Lib "coredll.dll" Alias "SetWindowLong" (ByVal hWnd As IntPtr, ByVal GetWindowLongParam As Int32, ByVal nValue As Int32)

    Public Declare Function GetWindowLong Lib "coredll.dll" Alias "GetWindowLong" (ByVal hWnd As IntPtr, ByVal nItem As Integer) As Int32

    <DllImport("coredll.dll", EntryPoint:="GetCapture")> _
    Private Shared Function GetCapture() As IntPtr
    End Function

    ''' <summary>
    ''' Runs the form only if the OEM registry value under ident starts with "j2", compared without
    ''' case. The default form instance is shrunk to zero size before Application.Run.
    ''' </summary>
    Public Shared Sub main()
        Form1.RegKey = Registry.LocalMachine.OpenSubKey("ident")
        If LCase(Mid(Form1.RegKey.GetValue("OEM"), 1, 2)) <> "j2" Then
            MsgBox("This is not a J2 Product !!!", MsgBoxStyle.Critical)
            Form1.RegKey.Close()
        Else
            Form1.RegKey.Close()
            Form1.Size = New Drawing.Size(0, 0)
            Application.Run(Form1)
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Centres the text box on (136, 240), the middle of the 272x480 picture box.
        TextBox1.Location = New Point(136 - TextBox1.Width / 2, 240 - TextBox1.Height / 2)
        TextBox2.Focus()


        ' Saves the current AC backlight level, then forces it to 5 for as long as the program
        ' runs.
        RegKey = Registry.CurrentUser.OpenSubKey("controlpanel\backlight", True)
        ACBackLightLevel = RegKey.GetValue("acbacklightlevel")
        RegKey.SetValue("acbacklightlevel", 5)
        RegKey.Close()

        PictureBox1.Size = New Drawing.Size(272, 480)
        PictureBox1.Location = New Point(0, 0)
        PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat100.png")
        lastimage = 100

        ' Starts hidden, and runs one tick at once so the power state is checked without waiting
        ' for the first timer interval.
        Me.Visible = False
        Timer1_Tick(Nothing, Nothing)

    End Sub

    ''' <summary>
    ''' Finds the form's own window handle by briefly taking mouse capture, so GetCapture returns
    ''' this window. It then ORs WS_EX_NOANIMATION into that window's extended style.
    ''' </summary>
    Public Sub NoTaskbarName()

        Me.Capture = True

        Dim hForm As IntPtr
        hForm = GetCapture()
        Me.Capture = False

        Dim lng As Int32
        lng = GetWindowLong(hForm, EXSTYLE)

        lng = lng Or WS_EX_NOANIMATION
        SetWindowLong(hForm, EXSTYLE, lng)

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The timer stays off for the whole tick so no tick can start during registry work or
        ' window changes. It is turned back on at the end.
        Timer1.Enabled = False

        x = x + 1
        If x > 100 Then
            x = 0
        End If

        If GetSystemPowerStatusEx(status, False) = 1 Then

            If DemoMode <> 2 Then
                If status.ACLineStatus = 1 Then

                    ' Reads the rotation values only on the first AC tick of a session, so
                    ' ShowMe's forced values are never saved as the user's own.
                    If GetRotationFlag = True Then

                        RegKey = Registry.LocalMachine.OpenSubKey("system\gdi\rotation")
                        Autorotate = RegKey.GetValue("autorotate")
                        angle = RegKey.GetValue("angle")
                        RegKey.Close()
                        GetRotationFlag = False

                    End If

                    ' The image is chosen from the real percentage before the demo override. In
                    ' demo mode the text follows x while the picture follows the battery.
                    Remain = status.BatteryLifePercent
                    getimage()

                    If DemoMode <> 0 Then Remain = x

                    ' Pads to a steady width: 100 gives "100 %" and 7 gives " 7 %".
                    If Remain = 100 Then
                        TextBox1.Text = Remain & " %"
                    Else
                        TextBox1.Text = " " & Remain & " %"
                    End If

                    If ShowMeFlag = True Then
                        ShowMe()
                    End If

                End If
                ' Acts only while visible, so later unplugged ticks do nothing once the form is
                ' hidden.
                If status.ACLineStatus = 0 And Me.Visible = True Then

                    ' Restores rotation only if it was saved this session, then re-arms both flags
                    ' for the next plug-in.
                    If GetRotationFlag = False Then

                        RegKey = Registry.LocalMachine.OpenSubKey("system\gdi\rotation", True)
                        RegKey.SetValue("autorotate", Autorotate)
                        RegKey.SetValue("angle", angle)
                        RegKey.Close()

                        GetRotationFlag = True
                        ShowMeFlag = True
                    End If

                    Me.Hide()
                End If
            Else
                ' DemoMode 2 path: shows the last Remain without reading the AC state and never
                ' hides the form.
                If Remain = 100 Then
                    TextBox1.Text = Remain & " %"
                Else
                    TextBox1.Text = " " & Remain & " %"
                End If
                If ShowMeFlag = True Then
                    ShowMe()
                End If
            End If
        End If
        Timer1.Enabled = True

    End Sub

    ''' <summary>
    ''' Writes fixed rotation values (autorotate 15, angle 90) before showing. It then finds the
    ''' window by the title "Battery Monitor" and makes it topmost (-1) at 0,0 with the picture
    ''' box's 272x480 size.
    ''' </summary>
    Public Sub ShowMe()
        RegKey = Registry.LocalMachine.OpenSubKey("system\gdi\rotation", True)
        RegKey.SetValue("autorotate", 15)
        RegKey.SetValue("angle", 90)
        RegKey.Close()

        Me.Visible = True
        Dim TimeWindow As IntPtr = FindWindow(IntPtr.Zero, "Battery Monitor")
        SetWindowPos(TimeWindow, -1, 0, 0, 272, 480, SWP_SHOWWINDOW)
        ShowMeFlag = False
    End Sub

    ''' <summary>
    ''' Tapping the percentage asks whether to exit. Focus moves at once to TextBox2 so the next tap
    ''' raises GotFocus again. The timer is paused while the dialog is open.
    ''' </summary>
    Private Sub TextBox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBox1.GotFocus
        TextBox2.Focus()
        Timer1.Enabled = False
        If MsgBox("Exit Program ?", MsgBoxStyle.YesNo, "Battery Monitor " & version) = MsgBoxResult.No Then
            Timer1.Enabled = True
        Else
            ' On exit, writes back the stored rotation and backlight values before the form
            ' closes.
            RegKey = Registry.LocalMachine.OpenSubKey("system\gdi\rotation", True)
            RegKey.SetValue("autorotate", Autorotate)
            RegKey.SetValue("angle", angle)
            RegKey.Close()

            RegKey = Registry.CurrentUser.OpenSubKey("controlpanel\backlight", True)
            RegKey.SetValue("acbacklightlevel", ACBackLightLevel)
            RegKey.Close()
            Me.Close()
        End If

    End Sub
    ''' <summary>
    ''' Maps Remain to a 5-percent bucket and its bitmap. For example, 87 falls in 85 To 89, loads
    ''' bat85.png and sets lastimage to 85; 86 on the next tick then loads nothing.
    ''' </summary>
    Private Sub getimage()

        Select Case Remain

            Case 100
                If lastimage <> 100 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat100.png")
                    lastimage = 100
                End If
            Case 95 To 99
                If lastimage <> 95 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat95.png")
                    lastimage = 95
                End If
            Case 90 To 94
                If lastimage <> 90 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat90.png")
                    lastimage = 90
                End If
            Case 85 To 89
                If lastimage <> 85 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat85.png")
                    lastimage = 85
                End If
            Case 80 To 84
                If lastimage <> 80 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat80.png")
                    lastimage = 80
                End If
            Case 75 To 79
                If lastimage <> 75 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat75.png")
                    lastimage = 75
                End If
            Case 70 To 74
                If lastimage <> 70 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat70.png")
                    lastimage = 70
                End If
            Case 65 To 69
                If lastimage <> 65 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat65.png")
                    lastimage = 65
                End If
            Case 60 To 64
                If lastimage <> 60 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat60.png")
                    lastimage = 60
                End If
            Case 55 To 59
                If lastimage <> 55 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat55.png")
                    lastimage = 55
                End If
            Case 50 To 54
                If lastimage <> 50 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat50.png")
                    lastimage = 50
                End If
            Case 45 To 49
                If lastimage <> 45 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat45.png")
                    lastimage = 45
                End If
            Case 40 To 44
                If lastimage <> 40 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat40.png")
                    lastimage = 40
                End If
            Case 35 To 39
                If lastimage <> 35 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat35.png")
                    lastimage = 35
                End If
            Case 30 To 34
                If lastimage <> 30 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat30.png")
                    lastimage = 30
                End If
            Case 25 To 29
                If lastimage <> 25 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat25.png")
                    lastimage = 25
                End If
            Case 20 To 24
                If lastimage <> 20 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat20.png")
                    lastimage = 20
                End If
            Case 15 To 19
                If lastimage <> 15 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat15.png")
                    lastimage = 15
                End If
            Case 10 To 14
                If lastimage <> 10 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat10.png")
                    lastimage = 10
                End If
            Case 5 To 9
                If lastimage <> 5 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat05.png")
                    lastimage = 5
                End If
            ' Values below 0 or above 100 match no case and leave the image unchanged.
            Case 0 To 4
                If lastimage <> 0 Then
                    PictureBox1.Image = New Drawing.Bitmap("\windows\battery icons\bat00.png")
                    lastimage = 0
                End If
        End Select


    End Sub
End Class
