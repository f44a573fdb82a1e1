Option Strict On
Option Explicit On
Option Compare Binary

Public Class Dialogbox

    Public Const SWP_SHOWWINDOW As Integer = &H40
    Declare Function FindWindow Lib "coredll.dll" Alias _
     "FindWindow" (ByVal classname As IntPtr, ByVal name As _
     String) As IntPtr
    Private Declare Function SetWindowPos Lib "coredll.dll" Alias _
     "SetWindowPos" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As _
     Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, _
     ByVal cy As Integer, ByVal uFlags As Integer) As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Runs inside the constructor, before the form is shown.
        ShowMe()
        'Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Dialogbox_Load(ByVal sender As System.Object, _
       ByVal e As System.EventArgs) Handles MyBase.Load

        ' ControlBox is off, so this button is the only way to close the form. It ends ShowDialog
        ' with OK.
        Me.Button1.DialogResult = DialogResult.OK

    End Sub

    ''' <summary>
    ''' Makes the window with this exact title topmost (-1), not this dialog, which is titled ERROR.
    ''' It is moved to 0,0 at 272x232. If no such window exists, the handle is zero and the result
    ''' is ignored.
    ''' </summary>
    Public Sub ShowMe()

        'Find top window
        Dim MainWindow As IntPtr = FindWindow(IntPtr.Zero, "PAL - PosiTerm Application Loader")
        'Show window without activating and put always on top


        SetWindowPos(MainWindow, -1, 0, 0, 272, 232, SWP_SHOWWINDOW)

    End Sub

End Class
