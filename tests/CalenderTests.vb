Public Class CalenderTests
    Inherits WithSettings

    ' Clicks the calendar picture on the form where a person would; the action works the calendar
    ' dialog it opens.
    Private Shared Sub OpenCalendar(ByVal f As Form, ByVal oAction As Action(Of Form))
        Dim bDone As Boolean, n As Integer
        TestSetup.OnNextForm(Sub(c)
                                 oAction(c) : bDone = True
                             End Sub)
        Dim pic = f.Controls.OfType(Of PictureBox).First()
        Dim pt = pic.PointToScreen(New Drawing.Point(pic.Width \ 2, pic.Height \ 2))
        For i = 1 To 30 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        XdoOn(f, "mousemove " & pt.X & " " & pt.Y & " click 1")
        Do Until bDone Or n > 300 : Application.DoEvents() : Threading.Thread.Sleep(10) : n += 1 : Loop
        Assert.True(bDone, "no calendar")
    End Sub

    ' Day and step buttons share texts ("3" to "6"); the step buttons come last.
    Private Shared Function Press(ByVal c As Form, ByVal cText As String) As String
        c.Controls.OfType(Of Button).Last(Function(b) b.Text = cText And b.Enabled).PerformClick()
        Return If(c.IsDisposed, "", c.Controls(53).Text)
    End Function

    <Fact>
    Public Sub PickedDayGoesIntoTheBox()
        For Each t As Object In {New txtDate, New txtDateORA}
            Using f As New Form With {.Width = 400}
                t.SetBounds(200, 80, 100, 20)
                f.Controls.Add(t) : f.Show()
                t.AddCalenderControl()
                t.Value = #3/10/2024#
                OpenCalendar(f, Sub(c) Press(c, "15"))
                Assert.Equal(#3/15/2024#, t.Value)
            End Using
        Next
        ' txtDate2 on a tool strip, through Calender2; the empty mask opens on today.
        Using f As New Form, ts As New ToolStrip, t As New txtDate2
            ts.Items.Add(t) : f.Controls.Add(ts) : f.Show()
            t.AddCalenderControl()
            OpenCalendar(f, Sub(c) Press(c, "1"))
            Assert.Equal(DateSerial(Today.Year, Today.Month, 1), t.Value)
        End Using
    End Sub

    <Fact>
    Public Sub StepButtonsMoveAndEscapeKeepsOldDate()
        Using f As New Form, t As New txtDate
            f.Controls.Add(t) : f.Show()
            t.AddCalenderControl()
            t.Value = #1/31/2024#
            Dim cSteps As String = ""
            OpenCalendar(f, Sub(c)
                                For Each k In {"4", "6", "3", "5"}
                                    cSteps &= Press(c, k) & ";"
                                Next
                                ' Escape goes once the dialog's window is up, again while it stays; should none arrive, the dialog is
                                ' closed 3 s later (with the stepped date) rather than left hanging.
                                Dim nTick As Integer = 0, tm As New Timer With {.Interval = 300, .Enabled = True}
                                AddHandler tm.Tick, Sub()
                                                        nTick += 1
                                                        If nTick Mod 3 = 1 AndAlso c.Visible Then XdoOn(c, "key Escape")
                                                        If nTick = 10 Then tm.Stop() : If c.Visible Then c.Close()
                                                    End Sub
                            End Sub)
            Assert.Equal("2 - 2024;2 - 2025;1 - 2025;1 - 2024;", cSteps)
            Assert.Equal(#1/31/2024#, t.Value)
        End Using
    End Sub

    <Fact>
    Public Sub MaskValueAndImpossibleDate()
        Using f As New Form, t As New txtDate, t2 As New TextBox With {.Top = 50}
            f.Controls.AddRange({t, t2})
            Assert.Equal(fox.GetEmptyDate(), t.Text)
            t.Value = #2/20/2024#
            Assert.Equal(#2/20/2024#, t.Value)
            t.Value = Nothing
            Assert.Equal(fox.GetEmptyDate(), t.Text)
            ' Month 31 or day 31 of February: no culture takes it; clicking away leaves the focus in the box.
            Dim pt As Drawing.Point, bFocused As Boolean
            ShowSteps(f, Sub() t.Focus(),
                                 Sub() t.Text = "02/31/2024",
                                 Sub() pt = t2.PointToScreen(New Drawing.Point(5, 5)),
                                 Sub() XdoOn(f, "mousemove " & pt.X & " " & pt.Y & " click 1"),
                                 Sub() bFocused = t.Focused)
            Assert.True(bFocused)
            Assert.Equal(Nothing, t.Value)
        End Using
    End Sub
End Class
