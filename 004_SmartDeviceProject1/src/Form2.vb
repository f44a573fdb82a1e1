Public Class Form2

    ''' <summary>
    ''' Label1 is Nothing until InitializeComponent runs, so add setup after it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
