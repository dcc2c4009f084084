' Same date entry as txtDate, but as a ToolStripTextBox, so every setting and read goes through
' the hosted TextBox. Events are forwarded to Obj's methods ending in 2, and the calendar attaches
' through Calender2. A read-only or disabled box skips all handling, and Value maps between the
' hosted text and a Date.
Imports System.Windows.Forms

Public Class txtDate2
    Inherits ToolStripTextBox

    Sub New()
        ' ToolStripTextBox has no MaxLength or blank setup of its own here, so the hosted TextBox
        ' is configured directly.
        TextBox.MaxLength = 10
        TextBox.Text = fox.GetEmptyDate()
    End Sub

    Public Sub AddCalenderControl()
        ' Left-aligned hosted text passes 2, and any other alignment passes 1.
        Calender2.AddCalenderControl(Me, CByte(IIf(TextBox.TextAlign = HorizontalAlignment.Left, 2, 1)))
    End Sub

    Public Sub txtDateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' When disabled or read-only, the Obj handlers are never reached.
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateChanged2(e, sender)
    End Sub

    Public Sub txtDateKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateKeyDown2(e, sender)
    End Sub

    Public Sub txtDateKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateKeyPress2(e, sender)
    End Sub

    Public Sub txtDateValidated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        ' The blank text is allowed. Other text that IsDate rejects beeps and asks focus back for
        ' the hosted box once the focus move under way is done.
        If Not IsDate(sender.text) And Not sender.Text = fox.GetEmptyDate() Then
            Beep()
            ' A ToolStripTextBox is not a Control and has no BeginInvoke, so the hosted TextBox
            ' queues its own Focus call.
            TextBox.BeginInvoke(New MethodInvoker(AddressOf TextBox.Focus))
        End If
    End Sub

    Public Property Value() As Date
        Get
            If IsDate(TextBox.Text) Then Return CDate(TextBox.Text)
            ' Blank or unparsable text returns the default Date value.
            Return Nothing
        End Get

        Set(ByVal Value As Date)
            ' Writing the default Date back restores the blank text instead of showing that date.
            If Value = Nothing Then TextBox.Text = fox.GetEmptyDate() : Exit Property
            If IsDBNull(Value) Then TextBox.Text = fox.GetEmptyDate() : Exit Property
            ' The conversion to text uses the current culture's date format.
            TextBox.Text = Value
        End Set
    End Property

End Class
