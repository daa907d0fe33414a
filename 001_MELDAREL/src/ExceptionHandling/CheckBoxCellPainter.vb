Imports Localization

Namespace ExceptionHandling

    ''' <summary>
    ''' Custom painting routines for DataGridView checkbox cells to add visual checkmark content.
    ''' Handles rendering of checkbox cells with visual checkmark when checked.
    ''' </summary>
    Module CheckBoxCellPainter

        ''' <summary>
        ''' Custom cell painting handler for DataGridView checkbox cells with visual checkmark content.
        ''' Draws a checkmark when the checkbox is checked and handles all custom painting logic.
        ''' </summary>
        ''' <param name="source">The DataGridView with custom checkbox columns</param>
        ''' <param name="e">Cell painting event arguments containing graphics and cell information</param>
        Friend Sub PaintCheckBoxCell(source As Object, e As DataGridViewCellPaintingEventArgs)
            ' The row and column checks run first, so header cells (index -1) are never indexed.
            ' Only exact DataGridViewCheckBoxCell instances whose late-bound property reads True
            ' are custom-painted.
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso source(e.ColumnIndex, e.RowIndex).GetType() Is GetType(DataGridViewCheckBoxCell) AndAlso CallByName(source(e.ColumnIndex, e.RowIndex), StringTable.GetText80(), CallType.Get) Then
                e.PaintBackground(e.ClipBounds, True)

                ' Draw the checkmark image manually
                If e.Value Then
                    ' Centres a 12 x 12 image; a 40 x 20 cell at (0, 0) gets it at (14, 4).
                    e.Graphics.DrawImage(My.Resources.Checkmark(), e.CellBounds.X + CInt(e.CellBounds.Width / 2) - 6, e.CellBounds.Y + CInt(e.CellBounds.Height / 2) - 6, 12, 12)
                End If

                ' Stops the default glyph, so unchecked cells show the background only.
                e.Handled = True
            End If
        End Sub

    End Module

End Namespace
