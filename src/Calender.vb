''' <summary>
''' The calendar of txtDate and txtDateORA. Calender2 holds the form, the shared values and imgClick;
''' this class adds the picture box that opens it beside a TextBox.
''' </summary>
Public Class Calender
    Inherits Calender2

    Public Sub New(ByVal dInputValue As Date)
        MyBase.New(dInputValue)
    End Sub

    ''' <summary>
    ''' A picture box beside one text box; it keeps that box's anchor and sits over the box's area.
    ''' </summary>
    Private Class picCalender
        Inherits PictureBox
        Private txtCalender As TextBox
        Public Sub New(ByVal oText As TextBox, ByVal nAlign As Byte)
            txtCalender = oText
            Image = System.Drawing.Image.FromFile(Reg.GetRegistryKey("ImageDir") + "Calender.gif")
            AddHandler Disposed, AddressOf Image.Dispose
            Visible = True : SizeMode = PictureBoxSizeMode.AutoSize
            Size = Image.Size
            ' Bottom edges meet: a box at Top 80 and 20 high, with a 16-high picture, gives Top
            ' 84.
            Top = txtCalender.Top + (txtCalender.Height - Height)
            Anchor = txtCalender.Anchor
            ' nAlign 1 puts the picture at the box's left edge; any other value puts it flush with
            ' the right edge.
            If nAlign = 1 Then
                Left = txtCalender.Left
            Else
                Left = txtCalender.Left + txtCalender.Width - Width
            End If
        End Sub
        Private Sub picClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
            If txtCalender.ReadOnly Or txtCalender.Enabled = False Or txtCalender.Visible = False Then Exit Sub
            ' The text reaches imgClick in the picture's Tag, and whatever Tag holds afterwards
            ' becomes the box's text.
            sender.tag = txtCalender.Text
            Call Calender.imgClick(sender, e)
            txtCalender.Text = sender.tag
            txtCalender.Focus()
        End Sub
    End Class

    Public Overloads Shared Sub AddCalenderControl(ByVal txtAddCalender As TextBox, ByVal nAlign As Byte)
        Dim thisFormControl = New picCalender(txtAddCalender, nAlign)
        txtAddCalender.FindForm.Controls.Add(thisFormControl)
        ' Brought to the front so it draws over the text box it overlaps.
        thisFormControl.BringToFront()
    End Sub
End Class
