''' <summary>
''' A Windows Forms control that draws a pressed image or a background image, then centred text in
''' the control's fore colour. A mouse down or up with any button except the right one sets or
''' clears the pressed flag and calls Invalidate, so OnPaint redraws in the new state. Text
''' containing a colon is split into stacked lines.
''' </summary>
Public Class PictureButton
    Inherits System.Windows.Forms.Control

    Private backgroundImg As Image
    Private pressedImg As Image
    Private pressed As Boolean = False

    Sub New()
        pressed = False
    End Sub

    Public Property BackgroundImage() As Image
        Get
            Return backgroundImg
        End Get
        Set(ByVal value As Image)
            backgroundImg = value
        End Set
    End Property

    Public Property PressedImage() As Image
        Get
            Return pressedImg
        End Get
        Set(ByVal value As Image)
            pressedImg = value
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' A right-button press is passed to the base class without changing the pressed state or
        ' repainting.
        If e.Button = Windows.Forms.MouseButtons.Right Then
            MyBase.OnMouseDown(e)
            Return
        End If

        pressed = True
        Invalidate()
        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Right Then
            MyBase.OnMouseUp(e)
            Return
        End If

        pressed = False
        Invalidate()
        MyBase.OnMouseUp(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' If no pressed image has been set, a pressed button still shows the background image.
        If pressed = True AndAlso pressedImg IsNot Nothing Then
            e.Graphics.DrawImage(pressedImg, 0, 0)
        Else
            e.Graphics.DrawImage(backgroundImg, 0, 0)
        End If
        Dim y As Integer
        Dim textBrush As New SolidBrush(ForeColor)
        If Text.Length > 0 Then
            ' Text such as "A:B:C" splits into three parts.
            If Text.IndexOf(":") <> -1 And Text.Length > 2 Then
                Dim s() As String
                s = Text.Split(":"c)
                ' The first line starts 5 pixels higher for each extra part, which keeps the block
                ' of 11-pixel lines centred. Three parts draw at y 12, 23 and 34. With five or
                ' more parts, y stays at 0.
                If s.Length = 2 Then
                    y = 17
                End If
                If s.Length = 3 Then
                    y = 12
                End If
                If s.Length = 4 Then
                    y = 7
                End If
                For Each word As String In s
                    Dim tsize As SizeF = e.Graphics.MeasureString(word, Font)
                    e.Graphics.DrawString(word, Font, textBrush, (ClientSize.Width - tsize.Width) / 2, y)
                    y += 11
                Next

            Else
                Dim tsize As SizeF = e.Graphics.MeasureString(Text, Font)
                e.Graphics.DrawString(Text, Font, textBrush, _
                        (ClientSize.Width - tsize.Width) / 2, _
                        (ClientSize.Height - tsize.Height) / 2)

            End If
            End If
        ' The brush is created anew on each paint, so it is disposed here once all text is drawn.
        textBrush.Dispose()

        MyBase.OnPaint(e)

    End Sub


End Class
