' The grids, CharLib and searchkey on forms shown modally under Xvfb (their own message loop, so
' ProcessCmdKey runs as in the program), driven by real keys and mouse moves from xdotool.
Public Class ControlTests
    ' A grid on a form over table t (columns A, B, C of text), bound through its DataView.
    Private Shared Function GridForm(ByVal g As DataGrid, ByVal ParamArray aRows() As String) As DataTable
        Dim dt As New DataTable("t"), ts As New DataGridTableStyle With {.MappingName = "t"}
        For Each c In {"A", "B", "C"}
            dt.Columns.Add(c)
            ts.GridColumnStyles.Add(New DataGridTextBoxColumn With {.MappingName = c, .HeaderText = c, .Width = 120})
        Next
        For Each r In aRows : dt.Rows.Add(r.Split(","c)) : Next
        g.TableStyles.Add(ts)
        g.DataSource = dt.DefaultView
        g.Dock = DockStyle.Fill
        Dim f As New Form With {.Width = 300, .Height = 260}
        f.Controls.Add(g)
        Return dt
    End Function

    Private Shared Function Cells(ByVal dt As DataTable) As String
        Return String.Join(" ", From r As DataRow In dt.Rows Select String.Join("", r.ItemArray))
    End Function

    <Fact>
    Public Sub GridLookupEnterClosesItsForm()
        For Each g As DataGrid In {New gridLookup, New gridLookupORA}
            GridForm(g, "a,b,c", "d,e,f")
            Dim lOpen As Boolean = False
            ShowSteps(g.FindForm, Sub() Xdo("key Down"), Sub() Xdo("key Return"), Sub() lOpen = True)
            Assert.False(lOpen, g.GetType.Name)
            Assert.Equal(1, g.CurrentRowIndex)
        Next
    End Sub

    <Fact>
    Public Sub GridformtranEnterAndArrowsGoToTheNextEnabledCell()
        Dim g As New gridformtran, seen As New List(Of String)
        Dim dt = GridForm(g, "a0,b0,c0", "a1,b1,c1", "a2,b2,c2")
        CType(g.TableStyles(0).GridColumnStyles("B"), DataGridTextBoxColumn).TextBox.Enabled = False
        Dim P = Sub() seen.Add(g.CurrentCell.RowNumber & "," & g.CurrentCell.ColumnNumber)
        ShowSteps(g.FindForm, Sub() Xdo("key Return"), P, Sub() Xdo("type z"), Sub() Xdo("key Down"), P, Sub() Xdo("key Prior"), P)
        Assert.Equal({"0,2", "1,0", "1,2"}, seen)
        Assert.Equal("z", dt.Rows(0)("C"))
    End Sub

    ' Presses the left button on one row's cell, moves through the rows between and lets go on another.
    Private Shared Function Drag(ByVal g As DataGrid, ByVal nFrom As Integer, ByVal nTo As Integer) As Action()
        Dim At = Function(n As Integer)
                     Dim b = g.GetCellBounds(n, 1), p = g.PointToScreen(New Drawing.Point(b.X + 5, b.Y + b.Height \ 2))
                     Return "mousemove " & p.X & " " & p.Y
                 End Function
        Dim aSteps As New List(Of Action) From {Sub() Xdo(At(nFrom) & " mousedown 1")}
        For n = nFrom + Math.Sign(nTo - nFrom) To nTo Step Math.Sign(nTo - nFrom)
            Dim k = n
            aSteps.Add(Sub() Xdo(At(k)))
        Next
        aSteps.Add(Sub() Xdo("mouseup 1"))
        Return aSteps.ToArray
    End Function

    <Fact>
    Public Sub ClsgridDraggingARowMovesItsValues()
        Dim g As New clsgrid With {.cFieldKey = "A"}
        Dim dt = GridForm(g, "0,p,", "1,q,", "2,r,", "3,s,", "4,t,")
        g.dvGrid = dt.DefaultView
        ' Up, the row lands below the one it is dropped on; down, on it; let go below the last row, nowhere.
        Dim Below = Sub()
                        Dim b = g.GetCellBounds(4, 1), p = g.PointToScreen(New Drawing.Point(b.X + 5, b.Bottom + 50))
                        Xdo("mousemove " & p.X & " " & p.Y)
                    End Sub
        ShowSteps(g.FindForm, Drag(g, 4, 1).Concat(Drag(g, 1, 3)).Concat(Drag(g, 2, 4).Take(3)).Concat({Below, Sub() Xdo("mouseup 1")}).ToArray)
        Assert.Equal("0p 4t 2r 1q 3s", Cells(dt))
    End Sub

    <Fact>
    Public Sub ClsgridReadOnlyOrBlankKeyMovesNothingAndDoScrollScrolls()
        Dim g As New clsgrid With {.cFieldKey = "A"}
        Dim dt = GridForm(g, "0,p,", ",q,", "2,r,"), nFirst As Integer
        g.dvGrid = dt.DefaultView
        ' Row 1's key is blank, dragged or dropped on (2 onto 0 lands on 1); then the grid is read-only.
        ' DoScroll there: Mono lays out an editable DataGrid again after a horizontal scroll, at column 0.
        Dim aEnd() As Action = {Sub() g.DoScroll(New ScrollEventArgs(ScrollEventType.ThumbPosition, 150)), Sub() nFirst = g.FirstVisibleColumn}
        ShowSteps(g.FindForm, Drag(g, 1, 2).Concat(Drag(g, 2, 0)).Concat({Sub() g.ReadOnly = True}).Concat(Drag(g, 0, 2)).Concat(aEnd).ToArray)
        Assert.Equal("0p q 2r", Cells(dt))
        Assert.Equal(1, nFirst)
    End Sub

    <Fact>
    Public Sub CharLibTakesItsLettersAndSpaceStepsThroughThem()
        Dim f As New Form, txt As New TextBox With {.MaxLength = 1}, seen As New List(Of String)
        f.Controls.Add(txt)
        Dim oLib As New Dirlib.CharLib(txt, "Y,N,X")
        Dim P = Sub() seen.Add(txt.Text)
        ShowSteps(f, Sub() Xdo("type N"), P, Sub() Xdo("type ,qy"), P, Sub() Xdo("key space"), P, Sub() Xdo("key space"), P,
            Sub() txt.Text = "", Sub() Xdo("key space"), P)
        Assert.Equal({"N", "N", "X", "Y", "Y"}, seen)
    End Sub

    <Fact>
    Public Sub SearchkeyGoesToTheFirstRowAtOrAfterTheTypedText()
        For Each lORA In {False, True}
            Dim g As New gridLookup With {.ReadOnly = True}, seen As New List(Of Integer)
            Dim dt = GridForm(g, "d,Delta,", "a,Alpha,", "e,Echo,", "b,Bravo,", "c,Charlie,")
            Dim dv As DataView = g.DataSource
            dv.Sort = "B"
            Dim oKey As Object = If(lORA, New searchkeyORA(g, dv), New searchkey(g, dv))
            Dim P = Sub() seen.Add(g.CurrentRowIndex)
            Dim Pause = Sub() Threading.Thread.Sleep(2100)
            ShowSteps(g.FindForm, Sub() Xdo("type e"), P, Pause, Sub() Xdo("type b"), P, Pause, Sub() Xdo("type d"), P, Sub() Xdo("type z"), P)
            ' Sorted: Alpha, Bravo, Charlie, Delta, Echo; after each pause the key starts over ("D", not
            ' "BD"), and "DZ" goes on to Echo.
            Assert.Equal({4, 1, 3, 4}, seen)
        Next
    End Sub
End Class
