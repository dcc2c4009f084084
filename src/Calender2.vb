''' <summary>
''' Provides a pop-up month calendar that picks a date into a ToolStripTextBox. AddCalenderControl
''' puts a clickable icon beside the box. Clicking it hands the box's text to imgClick through the
''' icon's Tag. imgClick builds the calendar form around that date, shows it modally, then returns
''' the chosen date through Tag. The constructor lays out a 7-by-7 button grid, four navigation
''' buttons and a month label, and frmRefresh repaints the grid for the current date. State lives in
''' the shared Calender.dValue, Calender.olddValue and Calender.frmCald fields, and every control is
''' reached by its index in the form's Controls collection.
''' </summary>
Public Class Calender2
    Public Shared dValue As Date, olddValue As Date
    Public Shared frmCald As Form
    ''' <summary>
    ''' Holds the month-year label. Because it is added after the 49 grid buttons and 4 navigation
    ''' buttons, it sits at index 53, which frmRefresh and butClick read directly.
    ''' </summary>
    Private lblCald As Label
    Private Class cmdCalender
        Inherits Button
        Public Sub New()
            MyBase.New()
            BackColor = Color.Wheat
        End Sub
    End Class
    Private Class frmCalender
        Inherits Form
        Public Sub New()
            ControlBox = False
            SizeGripStyle = SizeGripStyle.Hide
            KeyPreview = True
            BackColor = Color.White
            StartPosition = FormStartPosition.Manual
        End Sub

        ''' <summary>
        ''' KeyPreview lets the form see Escape before any button does. Escape restores the starting
        ''' date and closes, so the caller writes the original date back.
        ''' </summary>
        Private Sub frmKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
            If e.KeyChar = Chr(Keys.Escape) Then Calender.dValue = Calender.olddValue : Close()
        End Sub
    End Class
    Private Class picCalender
        Inherits PictureBox
        Private iAlign As Byte, txtCalender As ToolStripTextBox
        Public Sub New(ByRef oText As ToolStripTextBox, ByVal nAlign As Byte)
            txtCalender = oText : iAlign = nAlign
            ' Loads the icon from the directory stored under the ImageDir registry value. The
            ' Disposed handler releases the image together with the control.
            Image = System.Drawing.Image.FromFile(Reg.GetRegistryKey("ImageDir") + "Calender.gif")
            AddHandler Disposed, AddressOf Image.Dispose
            Visible = True : SizeMode = PictureBoxSizeMode.AutoSize
            Size = Image.Size
            ' Lines the icon's bottom edge up with the text box's bottom edge. An alignment of 1
            ' places it at the box's left edge; any other value places it at the right edge.
            Top = txtCalender.TextBox.Top + (txtCalender.Height - Height)
            Anchor = txtCalender.Anchor
            If iAlign = 1 Then
                Left = txtCalender.TextBox.Left
            Else
                Left = txtCalender.TextBox.Left + txtCalender.Width - Width
            End If
        End Sub
        Private Sub picClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
            ' Does nothing for a read-only, disabled or hidden box, so the calendar never
            ' overwrites such a field.
            If txtCalender.ReadOnly Or txtCalender.Enabled = False Or txtCalender.Visible = False Then Exit Sub
            sender.tag = txtCalender.Text
            Call Calender.imgClick(sender, e)
            txtCalender.Text = sender.tag
            txtCalender.Focus()
        End Sub
    End Class
    ''' <summary>
    ''' Controls must be added in this order. Grid buttons take indices 0 to 48, navigation buttons
    ''' 49 to 52, and the label 53.
    ''' </summary>
    Public Sub New(ByVal dInputValue As Date)
        Calender.frmCald = New frmCalender : Calender.dValue = dInputValue : Calender.olddValue = dInputValue
        Dim oCal As cmdCalender : Dim tmpFont As String
        tmpFont = Reg.GetRegistryKey("cldFont")
        For iRow As Byte = 1 To 7
            For iCol As Byte = 1 To 7
                oCal = New cmdCalender
                With oCal
                    .Font = New Font(tmpFont, 8, FontStyle.Regular) : .Height = 20 : .Width = 38
                    ' Each button overlaps its neighbour by one pixel. Column 1 starts at 0 and
                    ' column 2 at 37; row 1 sits at top 25 and row 2 at 44, leaving room for the
                    ' navigation bar.
                    .Left = ((iCol - 1) * .Width) - iCol + 1 : .Top = ((iRow - 1) * .Height) - iRow + 26
                    ' Column 7 is drawn red and column 6 blue.
                    If iCol Mod 7 = 0 Then .ForeColor = Color.Red
                    If iCol Mod 7 = 6 Then .ForeColor = Color.Blue
                    .FlatStyle = FlatStyle.Popup : .Visible = True
                    AddHandler oCal.Click, AddressOf butClick
                    Calender.frmCald.Controls.Add(oCal)
                End With
            Next iCol
        Next iRow

        'Thêm Line 50
        oCal = New cmdCalender
        With oCal
            .Top = 0 : .Left = 0 : .Height = 20 : .Width = 19 : .Text = "5" : .ForeColor = Color.Blue
            .Font = New Font("Webdings", 8, FontStyle.Regular) : .FlatStyle = FlatStyle.Popup
            AddHandler oCal.Click, AddressOf dClick
            Calender.frmCald.Controls.Add(oCal)
        End With
        'Thêm Line 51
        oCal = New cmdCalender
        With oCal
            .Top = 0 : .Left = 18 : .Height = 20 : .Width = 19 : .Text = "3" : .ForeColor = Color.Blue
            .Font = New Font("Webdings", 8, FontStyle.Regular) : .FlatStyle = FlatStyle.Popup
            AddHandler oCal.Click, AddressOf dClick
            Calender.frmCald.Controls.Add(oCal)
        End With
        'Thêm Line 52
        oCal = New cmdCalender
        With oCal
            .Top = 0 : .Left = 222 : .Height = 20 : .Width = 19 : .Text = "4" : .ForeColor = Color.Blue
            .Font = New Font("Webdings", 8, FontStyle.Regular) : .FlatStyle = FlatStyle.Popup
            AddHandler oCal.Click, AddressOf dClick
            Calender.frmCald.Controls.Add(oCal)
        End With
        oCal = New cmdCalender
        With oCal
            .Top = 0 : .Left = 240 : .Height = 20 : .Width = 19 : .Text = "6" : .ForeColor = Color.Blue
            .Font = New Font("Webdings", 8, FontStyle.Regular) : .FlatStyle = FlatStyle.Popup
            AddHandler oCal.Click, AddressOf dClick
            Calender.frmCald.Controls.Add(oCal)
        End With
        lblCald = New Label
        With lblCald
            .Top = 0 : .Left = 100 : .Height = 20 : .Width = 80
            .Font = New Font(tmpFont, 8, FontStyle.Bold) : .TextAlign = ContentAlignment.MiddleCenter
            ' Clicking the label takes the Case Else branch of dClick and jumps to today.
            AddHandler lblCald.Click, AddressOf dClick
            Calender.frmCald.Controls.Add(lblCald)
        End With
        With Calender.frmCald : .Width = 268 : .Height = 167 : End With

        Dim iDay As Byte : Dim aValue As String
        aValue = "Hai, Ba, Tư, Năm, Sáu, Bảy, CN"
        For iDay = 1 To 7
            ' GetControl(0, iDay) is iDay - 1, so row 0 (indices 0 to 6) becomes a disabled header
            ' holding the names taken from aValue.
            Calender.frmCald.Controls(GetControl(0, iDay)).Font = New Font(tmpFont, 6.5, FontStyle.Regular)
            Calender.frmCald.Controls(GetControl(0, iDay)).Text = fox.GetWordNum(aValue, iDay, ","c)
            Calender.frmCald.Controls(GetControl(0, iDay)).Enabled = False
        Next iDay
        frmRefresh()
    End Sub
    Public Shared Sub AddCalenderControl(ByVal txtAddCalender As ToolStripTextBox, ByVal nAlign As Byte)
        Dim thisFormControl = New picCalender(txtAddCalender, nAlign)
        txtAddCalender.TextBox.FindForm.Controls.Add(thisFormControl)
        thisFormControl.BringToFront()
    End Sub
    Private Shared Sub butClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Joins the clicked day with the label's "month - year" text at index 53 and parses the
        ' result as day-month - year, whatever the culture.
        Calender.dValue = Date.ParseExact(sender.Text + "-" + Calender.frmCald.Controls(53).Text, "d-M - yyyy", Nothing)
        Calender.frmCald.Close()
    End Sub
    ''' <summary>
    ''' Each navigation button is identified by its text. Month and year steps use AddMonths and
    ''' AddYears, which clamp the day, so the 31st stepped into a 30-day month lands on the 30th.
    ''' </summary>
    Private Shared Sub dClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Select Case sender.Text
            Case "3" : Calender.dValue = Calender.dValue.AddMonths(-1)
            Case "4" : Calender.dValue = Calender.dValue.AddMonths(1)
            Case "5" : Calender.dValue = Calender.dValue.AddYears(-1)
            Case "6" : Calender.dValue = Calender.dValue.AddYears(1)
            Case Else : Calender.dValue = Now.Date
        End Select
        frmRefresh()
        frmCald.Refresh()
    End Sub
    'Thủ tục xử lý chính
    Private Shared Sub frmRefresh()
        Dim t1st, t1stTrue, tEnd As Date, tValue As Date, i1 As Integer
        tValue = Calender.dValue : t1st = tValue.AddDays(1 - Calender.dValue.Day)
        ' Moves back to the Monday on or before the 1st. A Wednesday 1st (DayOfWeek 3) gives 2 - 4
        ' = -2 days, a Sunday 1st gives 2 - 8 = -6, and a Monday 1st stays put.
        t1stTrue = t1st.AddDays(2 - IIf(t1st.DayOfWeek = 0, 8, t1st.DayOfWeek + 1))
        tEnd = t1st.AddMonths(1).AddDays(-1)
        ' Walks the 42 cells of rows 1 to 6, indices 7 to 48. Cell 8 maps to row 2, column 1,
        ' index 14.
        For i1 = 1 To 42
            Dim iCol As Integer, iRow As Integer, oCell As Control, nId As Integer
            iCol = IIf(i1 Mod 7 = 0, 7, i1 Mod 7) : iRow = Int((i1 - 1) / 7) + 1 : nId = GetControl(iRow, iCol)
            oCell = Calender.frmCald.Controls(nId)
            ' Only days inside the current month get a number and stay clickable. Leading and
            ' trailing cells are blanked and disabled, so butClick never sees an empty text.
            If t1st <= t1stTrue.AddDays(i1 - 1) And t1stTrue.AddDays(i1 - 1) <= tEnd Then
                Dim dd As Date : dd = t1stTrue.AddDays(i1 - 1)
                Calender.frmCald.Controls(nId).Text = Trim(Str(dd.Day))
                If t1stTrue.AddDays(i1 - 1) = tValue Then
                    ' The current date is shown in bold and given TabIndex 0.
                    oCell.TabIndex = 0 : oCell.Font = New Font(oCell.Font.Name, 8, FontStyle.Bold)
                Else
                    oCell.Font = New Font(oCell.Font.Name, 8, FontStyle.Regular)
                End If
                Calender.frmCald.Controls(nId).Enabled = True
            Else
                oCell.Text = "" : oCell.Enabled = False
            End If
            oCell = Nothing
        Next i1
        ' Writes "month - year" without padding, for example "3 - " followed by the year. This
        ' matches the format butClick parses.
        Calender.frmCald.Controls(53).Text = Trim(Str(tValue.Month)) + " - " + Trim(Str(tValue.Year))
    End Sub
    ''' <summary>
    ''' Maps a grid row and column to a control index. Row 1, column 1 gives 7, and row 6, column 7
    ''' gives 48.
    ''' </summary>
    Private Shared Function GetControl(ByVal nRow As Integer, ByVal nCol As Integer)
        GetControl = nRow * 7 + nCol - 1
    End Function

    Public Shared Sub imgClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oCalender As Calender
        ' An empty date in the box starts the calendar on today.
        If sender.tag = fox.GetEmptyDate() Then sender.tag = CStr(Now.Date())
        oCalender = New Calender(CDate(sender.tag))
        ' Places the form 20 pixels below the icon, offset horizontally around it, in screen terms
        ' from the owner form's position.
        Calender.frmCald.Top = sender.Height + sender.Top + sender.FindForm().Top + 20
        Calender.frmCald.Left = sender.Left - (sender.Width + Calender.frmCald.Width) / 2 + sender.FindForm.Left
        ' ShowDialog blocks until a day click or Escape closes the form. dValue then holds the
        ' picked date or the restored original.
        Calender.frmCald.ShowDialog()
        sender.Tag = CStr(Calender.dValue)
        Calender.frmCald.Dispose()
    End Sub
End Class
