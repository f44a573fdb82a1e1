<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.ImageList6 = New System.Windows.Forms.ImageList
        Me.ImageList12 = New System.Windows.Forms.ImageList
        Me.ImageList9 = New System.Windows.Forms.ImageList
        Me.ImageList11 = New System.Windows.Forms.ImageList
        Me.Timer1 = New System.Windows.Forms.Timer
        Me.ImageList10 = New System.Windows.Forms.ImageList
        Me.ImageList5 = New System.Windows.Forms.ImageList
        Me.ImageList1 = New System.Windows.Forms.ImageList
        Me.ImageList7 = New System.Windows.Forms.ImageList
        Me.ImageList3 = New System.Windows.Forms.ImageList
        Me.ImageList2 = New System.Windows.Forms.ImageList
        Me.ImageList8 = New System.Windows.Forms.ImageList
        Me.Timer2 = New System.Windows.Forms.Timer
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.ProgressBar2 = New System.Windows.Forms.ProgressBar
        Me.Label5 = New System.Windows.Forms.Label
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.PictureBox16 = New System.Windows.Forms.PictureBox
        Me.ImageList13 = New System.Windows.Forms.ImageList
        Me.PictureBox4 = New System.Windows.Forms.PictureBox
        Me.ImageList4 = New System.Windows.Forms.ImageList
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(16, 64)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(344, 304)
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(32, 72)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(200, 256)
        '
        'ImageList6
        '
        Me.ImageList6.ImageSize = New System.Drawing.Size(256, 16)
        Me.ImageList6.Images.Clear()
        Me.ImageList6.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        '
        'ImageList12
        '
        Me.ImageList12.ImageSize = New System.Drawing.Size(256, 25)
        Me.ImageList12.Images.Clear()
        Me.ImageList12.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        '
        'ImageList9
        '
        Me.ImageList9.ImageSize = New System.Drawing.Size(115, 55)
        Me.ImageList9.Images.Clear()
        Me.ImageList9.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.ImageList9.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        '
        'ImageList11
        '
        Me.ImageList11.ImageSize = New System.Drawing.Size(100, 100)
        Me.ImageList11.Images.Clear()
        Me.ImageList11.Images.Add(CType(resources.GetObject("resource4"), System.Drawing.Image))
        '
        'Timer1
        '
        Me.Timer1.Interval = 300
        '
        'ImageList10
        '
        Me.ImageList10.ImageSize = New System.Drawing.Size(80, 55)
        Me.ImageList10.Images.Clear()
        Me.ImageList10.Images.Add(CType(resources.GetObject("resource5"), System.Drawing.Image))
        Me.ImageList10.Images.Add(CType(resources.GetObject("resource6"), System.Drawing.Image))
        '
        'ImageList5
        '
        Me.ImageList5.ImageSize = New System.Drawing.Size(122, 40)
        Me.ImageList5.Images.Clear()
        Me.ImageList5.Images.Add(CType(resources.GetObject("resource7"), System.Drawing.Image))
        '
        'ImageList1
        '
        Me.ImageList1.ImageSize = New System.Drawing.Size(45, 45)
        Me.ImageList1.Images.Clear()
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource8"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource9"), System.Drawing.Image))
        '
        'ImageList7
        '
        Me.ImageList7.ImageSize = New System.Drawing.Size(55, 55)
        Me.ImageList7.Images.Clear()
        Me.ImageList7.Images.Add(CType(resources.GetObject("resource10"), System.Drawing.Image))
        Me.ImageList7.Images.Add(CType(resources.GetObject("resource11"), System.Drawing.Image))
        '
        'ImageList3
        '
        Me.ImageList3.ImageSize = New System.Drawing.Size(52, 63)
        Me.ImageList3.Images.Clear()
        Me.ImageList3.Images.Add(CType(resources.GetObject("resource12"), System.Drawing.Image))
        Me.ImageList3.Images.Add(CType(resources.GetObject("resource13"), System.Drawing.Image))
        Me.ImageList3.Images.Add(CType(resources.GetObject("resource14"), System.Drawing.Image))
        Me.ImageList3.Images.Add(CType(resources.GetObject("resource15"), System.Drawing.Image))
        '
        'ImageList2
        '
        Me.ImageList2.ImageSize = New System.Drawing.Size(66, 47)
        Me.ImageList2.Images.Clear()
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource16"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource17"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource18"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource19"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource20"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource21"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource22"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource23"), System.Drawing.Image))
        '
        'ImageList8
        '
        Me.ImageList8.ImageSize = New System.Drawing.Size(135, 55)
        Me.ImageList8.Images.Clear()
        Me.ImageList8.Images.Add(CType(resources.GetObject("resource24"), System.Drawing.Image))
        Me.ImageList8.Images.Add(CType(resources.GetObject("resource25"), System.Drawing.Image))
        '
        'Timer2
        '
        Me.Timer2.Interval = 250
        '
        'ListBox1
        '
        Me.ListBox1.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
        Me.ListBox1.BackColor = System.Drawing.SystemColors.Window
        Me.ListBox1.Location = New System.Drawing.Point(0, 384)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(136, 30)
        Me.ListBox1.TabIndex = 6
        Me.ListBox1.Visible = False
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.SystemColors.ControlLight
        Me.TextBox2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.TextBox2.Location = New System.Drawing.Point(80, 152)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(80, 40)
        Me.TextBox2.TabIndex = 0
        Me.TextBox2.Visible = False
        '
        'ProgressBar2
        '
        Me.ProgressBar2.Location = New System.Drawing.Point(29, 328)
        Me.ProgressBar2.Name = "ProgressBar2"
        Me.ProgressBar2.Size = New System.Drawing.Size(200, 10)
        Me.ProgressBar2.Visible = False
        '
        'Label5
        '
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(29, 248)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(200, 64)
        Me.Label5.Text = "Label5"
        Me.Label5.Visible = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(336, 0)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(73, 46)
        Me.PictureBox3.Visible = False
        '
        'PictureBox16
        '
        Me.PictureBox16.Image = CType(resources.GetObject("PictureBox16.Image"), System.Drawing.Image)
        Me.PictureBox16.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox16.Name = "PictureBox16"
        Me.PictureBox16.Size = New System.Drawing.Size(116, 44)
        Me.PictureBox16.Visible = False
        '
        'ImageList13
        '
        Me.ImageList13.ImageSize = New System.Drawing.Size(108, 40)
        Me.ImageList13.Images.Clear()
        Me.ImageList13.Images.Add(CType(resources.GetObject("resource26"), System.Drawing.Image))
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(387, 334)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(144, 80)
        '
        'ImageList4
        '
        Me.ImageList4.ImageSize = New System.Drawing.Size(125, 30)
        Me.ImageList4.Images.Clear()
        Me.ImageList4.Images.Add(CType(resources.GetObject("resource27"), System.Drawing.Image))
        Me.ImageList4.Images.Add(CType(resources.GetObject("resource28"), System.Drawing.Image))
        Me.ImageList4.Images.Add(CType(resources.GetObject("resource29"), System.Drawing.Image))
        '
        'Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.PictureBox4)
        Me.Controls.Add(Me.PictureBox16)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.ProgressBar2)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "PAL - PosiTerm App Loader"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents ImageList6 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList12 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList9 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList11 As System.Windows.Forms.ImageList
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ImageList10 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList5 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList7 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList3 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList8 As System.Windows.Forms.ImageList
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents ProgressBar2 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox16 As System.Windows.Forms.PictureBox
    Friend WithEvents ImageList13 As System.Windows.Forms.ImageList
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents ImageList4 As System.Windows.Forms.ImageList

End Class
