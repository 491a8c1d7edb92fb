Imports Brarozo.App.Conversion.ExceptionHandler

''' <summary>
''' Stops column resizing by dropping mouse-downs on column borders, and shows a tooltip with
''' the text of whichever cell the pointer rests on. One ToolTip and the last hovered cell are
''' kept between mouse moves, so the tip is rebuilt only when the pointer crosses into a
''' different cell.
''' </summary>
Public Class ConversionDataGrid
    Inherits DataGrid
    Private comment As New ToolTip()
    Private hoverCell As New DataGridCell()

    Protected Overrides Sub OnMouseDown(ByVal e As _
              System.Windows.Forms.MouseEventArgs)
        Dim hti As DataGrid.HitTestInfo
        hti = Me.HitTest(New Point(e.X, e.Y))

        If hti.Type = DataGrid.HitTestType.ColumnResize Then
            'Prevent ColumnResize: Column resizing in the grid by ignoring the mouse down event.
            'This occurs because the dataset that is bound to the grid does not contain the same
            'information as the datagrid.
            Exit Sub
        End If
        MyBase.OnMouseDown(e)
    End Sub


    Protected Overrides Sub OnMouseMove(ByVal e As _
              System.Windows.Forms.MouseEventArgs)
        Try
            Dim hti As DataGrid.HitTestInfo = HitTest(e.X, e.Y)
            ' Acts only when no left-button drag is in progress, the pointer is over a data
            ' cell, and that cell differs from the one last recorded, so moving inside one
            ' cell leaves the tip alone.
            If e.Button <> MouseButtons.Left AndAlso _
                hti.Type = DataGrid.HitTestType.Cell And _
                (hti.Row <> hoverCell.RowNumber Or _
                 hti.Column <> hoverCell.ColumnNumber) Then
                If comment.Active Then comment.Active = False
                hoverCell.RowNumber = hti.Row
                hoverCell.ColumnNumber = hti.Column
                ' Only cells within the visible counts from the first visible row and column
                ' get a tip; with 10 visible rows from row 5, row index 15 is skipped though
                ' hoverCell still records it.
                If (VertScrollBar.Value + VisibleRowCount - 1 >= hoverCell.RowNumber And _
                    FirstVisibleColumn + VisibleColumnCount - 1 >= hoverCell.ColumnNumber) Then
                    Dim sTip As String
                    sTip = Me.Item(hoverCell.RowNumber, hoverCell.ColumnNumber).ToString
                    If sTip.Length > 0 Then
                        comment.SetToolTip(Me, sTip)
                        comment.Active = True
                    End If
                End If
            End If
            MyBase.OnMouseMove(e)
        Catch ex As Exception
            ' After an exception is logged, the base handler is not called for that move.
            ExceptionLogger.LogException(ex)
        End Try
    End Sub

End Class
