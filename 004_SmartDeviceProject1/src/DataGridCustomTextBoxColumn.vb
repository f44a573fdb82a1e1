Namespace DataGridCustomColumns

    ''' <summary>
    ''' A text column that paints every other row in AlternatingBackColor. Owner is the grid that
    ''' the column belongs to.
    ''' </summary>
    Public Class DataGridCustomTextBoxColumn
        Inherits DataGridTextBoxColumn

        Public Owner As DataGrid
        Public AlternatingBackColor As Color

        Protected Overloads Overrides Sub Paint(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As Brush, ByVal foreBrush As Brush, ByVal alignToRight As Boolean)
            If rowNum Mod 2 = 1 Then backBrush = New SolidBrush(AlternatingBackColor)
            MyBase.Paint(g, bounds, source, rowNum, backBrush, foreBrush, alignToRight)
        End Sub

        ' The device's grid only shows its cells; it puts no edit box over the current cell.
        Protected Overloads Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As Rectangle, ByVal [readOnly] As Boolean, ByVal displayText As String, ByVal cellIsVisible As Boolean)
        End Sub

    End Class

End Namespace
