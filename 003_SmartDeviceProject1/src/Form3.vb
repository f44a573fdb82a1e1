''' <summary>
''' On-screen entry of the share's username and password. Form1.Keypad1 and Keypad2 wait until
''' the entry lands in Form1.UserName (storloc 1) or Form1.PassWord (storloc 2), and read "~~~" as
''' an empty entry.
''' </summary>
Public Class Form3

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim entry As String = TextBox1.Text
        If entry = "" Then entry = "~~~"
        If Form1.storloc = 1 Then
            Form1.UserName = entry
        ElseIf Form1.storloc = 2 Then
            Form1.PassWord = entry
        End If
        Hide()
    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress
        If e.KeyChar = ChrW(Keys.Enter) Then
            e.Handled = True
            Button1_Click(sender, e)
        End If
    End Sub

End Class
