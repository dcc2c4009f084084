' A TextBox for date entry that starts as the blank from fox.GetEmptyDate and holds ten
' characters. It forwards text, key-down and key-press events to Obj, but only while it is
' editable and enabled. When it is left, it rejects text that is neither a date nor that blank.
' Value converts between the text and a Date.
Imports System.Windows.Forms

Public Class txtDate
    Inherits TextBox

    Sub New()
        MyBase.New()
        MaxLength = 10
        Text = fox.GetEmptyDate()
    End Sub

    Public Sub AddCalenderControl()
        ' The alignment picks the byte, so left-aligned text passes 2 and centred or right-aligned
        ' text passes 1.
        Calender.AddCalenderControl(Me, CByte(IIf(TextAlign = HorizontalAlignment.Left, 2, 1)))
    End Sub

    Public Sub txtDateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' sender is read late-bound, so the ReadOnly and Enabled checks resolve at run time.
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateChanged(e, sender)
    End Sub

    Public Sub txtDateKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateKeyDown(e, sender)
    End Sub

    Public Sub txtDateKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtDateKeyPress(e, sender)
    End Sub

    Public Sub txtDateValidated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        ' The blank text counts as valid. Any other text that IsDate rejects beeps and asks for
        ' focus back once the focus move under way is done.
        If Not IsDate(sender.text) And Not sender.Text = fox.GetEmptyDate() Then
            Beep()
            BeginInvoke(New MethodInvoker(AddressOf Focus))
        End If
    End Sub

    Public Property Value() As Date
        Get
            If IsDate(Text) Then Return CDate(Text)
            ' Blank or unparsable text yields the default Date value rather than an error.
            Return Nothing
        End Get

        Set(ByVal Value As Date)
            ' This comparison matches the default Date, so the getter's result for blank text
            ' writes the blank back.
            If Value = Nothing Then Text = fox.GetEmptyDate() : Exit Property
            If IsDBNull(Value) Then Text = fox.GetEmptyDate() : Exit Property
            ' The Date becomes text through the current culture's format.
            Text = Value
        End Set
    End Property

End Class
