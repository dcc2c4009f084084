' Lets the user drag a row of a DataGrid bound to dvGrid to a new position. OnMouseDown records
' the pressed row in nRow. While the left button is held, OnMouseMove tracks the hovered row in
' ncurRow and draws a gray drop line at the pointer. OnMouseUp erases the line and calls MoveRow,
' which walks the row to its target by swapping neighbours through ChangeRows. Presses on a
' row-resize border skip all of this. dvGrid and cFieldKey must be set before a drag ends.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data

Public Class clsgrid
    Inherits gridformtran

    '============================================================================
    Public Sub DoScroll(ByVal se As System.Windows.Forms.ScrollEventArgs)
        ' Passes the event to the DataGrid's horizontal scroll handler, so outside code can scroll
        ' this grid.
        Call GridHScrolled(Me, se)
    End Sub
    ''' <summary>
    ''' Turns true only after the pointer enters a different row with the left button held;
    ''' OnMouseUp moves rows only then.
    ''' </summary>
    Private isMouseDown As Boolean
    ''' <summary>
    ''' Set on each mouse down when the press hits a row-resize border; the drag code ignores events
    ''' until the next press.
    ''' </summary>
    Private isRowResize As Boolean
    ''' <summary>
    ''' Pointer Y where the drop line was last drawn.
    ''' </summary>
    Private oldHorizontal As Integer
    ''' <summary>
    ''' Row under the pointer at mouse down, which is the row being moved; HitTest gives -1 outside
    ''' the rows.
    ''' </summary>
    Private nRow As Integer
    Private ncurRow As Integer
    '============================================================================
    Public cFieldKey As String
    ''' <summary>
    ''' Rows are swapped by rewriting their values through this view, so the bound data changes
    ''' along with the display.
    ''' </summary>
    Public dvGrid As DataView
    '============================================================================
    Private Sub MoveRow(ByVal nfromRow As Integer, ByVal ntoRow As Integer)
        ' Any exception, such as an index outside the view, ends the move quietly and keeps the
        ' swaps already made.
        Try

            If Me.ReadOnly = True Then Exit Sub
            If IsDBNull(dvGrid(nfromRow)(cFieldKey)) Then Exit Sub
            If Trim(Me.dvGrid(nfromRow)(cFieldKey)) = "" Then Exit Sub
            If IsDBNull(Me.dvGrid(ntoRow)(cFieldKey)) Then Exit Sub
            If Trim(Me.dvGrid(ntoRow)(cFieldKey)) = "" Then Exit Sub

            If ntoRow < 0 Or nfromRow < 0 Then Exit Sub

            If ntoRow = nfromRow Then Exit Sub

            Dim i As Integer


            ' Moving down, e.g. 2 to 5, swaps (2,3), (3,4), (4,5): the record ends at 5 and rows 3
            ' to 5 each move up one.
            If nfromRow < ntoRow Then
                For i = nfromRow To ntoRow - 1
                    ChangeRows(i, i + 1)
                Next
            End If

            ' Moving up, e.g. 5 to 3, swaps (5,4), (4,3): the record ends at 3 and rows 3 and 4
            ' each move down one.
            If nfromRow > ntoRow Then
                For i = nfromRow To ntoRow + 1 Step -1
                    ChangeRows(i, i - 1)

                Next
            End If

            Me.Refresh()

        Catch ex As Exception

        End Try

    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        If Not isRowResize Then
            If isMouseDown Then
                ' Repaints the grid to wipe the drop line before the rows change.
                RefreshLine(oldHorizontal)
                ' The row lands just below the hovered row. Row 5 dropped on row 2 goes to 3, and
                ' row 2 dropped on row 5 goes to 5. Below the last row (-1) MoveRow moves nothing.
                If (Me.ncurRow < Me.nRow And Me.ncurRow >= 0) Then
                    MoveRow(Me.nRow, Me.ncurRow + 1)
                Else
                    MoveRow(Me.nRow, Me.ncurRow)
                End If

            End If
        End If

        MyBase.OnMouseUp(e)
    End Sub


    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Left-button drags that are not resizes stop here and never reach the base grid; other
        ' moves go to the base.
        If Not isRowResize AndAlso e.Button = MouseButtons.Left Then
            Dim hti As HitTestInfo
            hti = HitTest(e.X, e.Y)

            ' Acts only when the pointer enters a new row, so the line is redrawn once per row
            ' crossed.
            If hti.Row <> ncurRow Then
                If isMouseDown Then RefreshLine(oldHorizontal)

                ncurRow = hti.Row

                DrawLine(e.Y)

                oldHorizontal = e.Y
                isMouseDown = True
            End If
        Else
            MyBase.OnMouseMove(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim hti As HitTestInfo
        hti = HitTest(e.X, e.Y)
        isRowResize = False
        If (hti.Type = HitTestType.RowResize) Then
            isRowResize = True
            Try
                MyBase.OnMouseDown(e)
            Catch ex As Exception

            End Try

        Else
            ' Both start at the pressed row, so OnMouseMove flags a drag only after the pointer
            ' leaves it.
            Me.nRow = hti.Row
            Me.ncurRow = hti.Row
            isMouseDown = False
            MyBase.OnMouseDown(e)
        End If
    End Sub

    Private Sub DrawLine(ByVal row As Integer)
        Dim g As Graphics
        ' Draws straight onto the window rather than in OnPaint, so the next repaint removes the
        ' line.
        g = Graphics.FromHwnd(Me.Handle)
        Dim p As Pen
        p = New Pen(SystemColors.GrayText, 2)

        g.DrawLine(p, 0, row, Me.Size.Width, row)
        p.Dispose()
        g.Dispose()
    End Sub

    Private Sub RefreshLine(ByVal row As Integer)
        ' Repaints the whole control, erasing whatever DrawLine put on the window.
        Me.Refresh()
    End Sub

    Private Sub ChangeRows(ByVal nfromRow As Integer, ByVal ntoRow As Integer)
        Dim i As Integer
        Dim nFieldCount As Integer
        Dim strfieldname As String
        Dim oTemp As Object
        ' Every column of the table is swapped, not just the shown ones, so the whole record
        ' changes places.
        nFieldCount = Me.dvGrid.Table.Columns.Count - 1
        For i = 0 To nFieldCount

            strfieldname = Me.dvGrid.Table.Columns.Item(i).ColumnName
            oTemp = Me.dvGrid.Item(nfromRow).Item(strfieldname)
            Me.dvGrid.Item(nfromRow).Item(strfieldname) = Me.dvGrid.Item(ntoRow).Item(strfieldname)
            Me.dvGrid.Item(ntoRow).Item(strfieldname) = oTemp

        Next i

    End Sub
End Class
