' Obj and ObjORA handlers wired to boxes on a form as the program wires them, typed into with
' xdotool (see TestSetup.ShowSteps).
Public Class ObjTests
    ' Types a date, blanks positions 1 to 5 with Delete, types a letter and a digit at 0: text|caret after each.
    Private Shared Function TypeDate(ByVal f As Form, ByVal txt As TextBox) As List(Of String)
        ' Records text and caret after each of the three phases: typing, deleting, then typing at
        ' position 0.
        Dim seen As New List(Of String)
        Dim P = Sub() seen.Add(txt.Text & "|" & txt.SelectionStart)
        ' Eight digits fill the mask around the slashes, leaving the caret at 10; Delete over 1 to
        ' 5 blanks the digits but keeps the slashes; at 0 the letter is dropped and 1 replaces the
        ' first digit.
        ShowSteps(f, Sub() txt.Focus(), Sub() txt.Select(0, 0), Sub() Xdo("type 25122024"), P,
            Sub() txt.Select(1, 5), Sub() Xdo("key Delete"), P, Sub() txt.Select(0, 0), Sub() Xdo("type a1"), P)
        Return seen
    End Function

    ''' <summary>
    ''' Expected results of TypeDate, shared by the TextBox and ToolStrip date tests.
    ''' </summary>
    Private Shared ReadOnly aDate() As String = {"25/12/2024|10", "2 /  /2024|1", "1 /  /2024|1"}

    <Theory, InlineData(False), InlineData(True)>
    Public Sub DateBoxKeepsItsMaskAndEnterTabs(ByVal lORA As Boolean)
        ' Starts from the empty mask, and MaxLength 10 matches its width.
        Dim f As New Form, txt As New TextBox With {.Text = fox.GetEmptyDate, .MaxLength = 10}, txtNext As New TextBox With {.Top = 30}
        f.Controls.AddRange({txt, txtNext})
        If lORA Then
            AddHandler txt.TextChanged, Sub(s, e) ObjORA.txtDateChanged(e, txt)
            AddHandler txt.KeyDown, Sub(s, e) ObjORA.txtDateKeyDown(e, txt)
            AddHandler txt.KeyPress, Sub(s, e) ObjORA.txtDateKeyPress(e, txt)
            ' txtKeyPressEnter has the event's own signature, so it is attached directly without a
            ' lambda.
            AddHandler txt.KeyPress, AddressOf ObjORA.txtKeyPressEnter
        Else
            AddHandler txt.TextChanged, Sub(s, e) Obj.txtDateChanged(e, txt)
            AddHandler txt.KeyDown, Sub(s, e) Obj.txtDateKeyDown(e, txt)
            AddHandler txt.KeyPress, Sub(s, e) Obj.txtDateKeyPress(e, txt)
            AddHandler txt.KeyPress, AddressOf Obj.txtKeyPressEnter
        End If
        Assert.Equal(aDate, TypeDate(f, txt))
        ' Return in the date box must move focus to txtNext.
        ShowSteps(f, Sub() txt.Focus(), Sub() Xdo("key Return"))
        Assert.Same(txtNext, f.ActiveControl)
    End Sub

    <Fact>
    Public Sub ToolStripDateBoxKeepsItsMask()
        ' The ToolStrip box uses the "2" handlers, and TypeDate drives its inner TextBox; Enter is
        ' not checked here.
        Dim f As New Form, ts As New ToolStrip, tb As New ToolStripTextBox With {.Text = fox.GetEmptyDate, .MaxLength = 10}
        ts.Items.Add(tb)
        f.Controls.Add(ts)
        AddHandler tb.TextChanged, Sub(s, e) Obj.txtDateChanged2(e, tb)
        AddHandler tb.KeyDown, Sub(s, e) Obj.txtDateKeyDown2(e, tb)
        AddHandler tb.KeyPress, Sub(s, e) Obj.txtDateKeyPress2(e, tb)
        Assert.Equal(aDate, TypeDate(f, tb.TextBox))
    End Sub

    <Theory, InlineData(False), InlineData(True)>
    Public Sub NumberBoxFormatsWhatIsTyped(ByVal lORA As Boolean)
        Dim f As New Form, txt As New TextBox With {.MaxLength = 12}, seen As New List(Of String)
        f.Controls.Add(txt)
        ' TextChanged reformats the text; KeyPress filters keys. Both get the same pattern.
        AddHandler txt.TextChanged, Sub(s, e) If lORA Then ObjORA.txtNumericChanged(txt, "#,##0.00") Else Obj.txtNumericChanged(txt, "#,##0.00")
        AddHandler txt.KeyPress, Sub(s, e) If lORA Then ObjORA.txtNumericKeyPress(e, txt, "#,##0.00") Else Obj.txtNumericKeyPress(e, txt, "#,##0.00")
        Dim P = Sub() seen.Add(txt.Text & "|" & txt.SelectionStart)
        ' Traced: 1 gives 1.00 with caret 1; in 2a34 the letter is dropped, giving 1,234.00 with
        ' caret 5; .5 gives 1,234.50 with caret 7; minus signs it with caret 0.
        ShowSteps(f, Sub() Xdo("type 1"), P, Sub() Xdo("type 2a34"), P, Sub() Xdo("type .5"), P, Sub() Xdo("type -"), P)
        Assert.Equal({"1.00|1", "1,234.00|5", "1,234.50|7", "-1,234.50|0"}, seen)
    End Sub

    ' The given SELECT TOP 1 is SQL Server's: SQLite (and so the Oracle stand-in) refuses it, as
    ' Oracle does, so a letter or digit key ends in that error and nothing is completed.
    <Theory, InlineData(False), InlineData(True)>
    Public Sub IObjectQueriesOnLettersAndDigitsOnly(ByVal lORA As Boolean)
        Const cTable As String = "CREATE TABLE cust (Code TEXT); INSERT INTO cust VALUES ('K100'), ('K200');"
        ' Both connections exist, but only the one for the chosen variant is opened.
        Dim cn As New SQLiteConnection("Data Source=:memory:"), oc As New System.Data.OracleClient.OracleConnection
        If lORA Then
            Dim cFile As String = IO.Path.GetTempFileName()
            TestSetup.NewDatabase(cFile, "oracle.sql")
            ' SERVICE_NAME is the path of the temporary file that NewDatabase has just filled from
            ' oracle.sql.
            oc.ConnectionString = "Data Source=(DESCRIPTION=(CONNECT_DATA=(SERVICE_NAME=" & cFile & ")))"
            oc.Open()
            Oracle.ORAExecute(oc, cTable)
        Else
            cn.Open()
            sqlite.SQLExecute(cn, cTable)
        End If
        Dim f As New Form, txt As New TextBox, errs As New List(Of String)
        f.Controls.Add(txt)
        ' Each key's failure is logged with its key code, so the test can see which keys reached
        ' the query.
        AddHandler txt.KeyUp, Sub(s, e)
                                  Try
                                      If lORA Then ObjORA.IObject(e, oc, txt, "Code", "cust", "Code LIKE '" & txt.Text & "%'", "Code") _
                                      Else Obj.IObject(e, cn, txt, "Code", "cust", "Code LIKE '" & txt.Text & "%'", "Code")
                                  Catch ex As Exception
                                      errs.Add(e.KeyCode.ToString & " " & ex.Message)
                                  End Try
                              End Sub
        ' Left, BackSpace and Shift_L are neither letters nor digits and must not query; only K
        ' does, giving one error.
        ShowSteps(f, Sub() Xdo("key Left BackSpace Shift_L"), Sub() Xdo("type K"))
        Assert.Equal(1, errs.Count)
        Assert.StartsWith("K ", errs(0))
        Assert.Contains("syntax error", errs(0))
        Assert.Equal("K", txt.Text)
    End Sub
End Class
