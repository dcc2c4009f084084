' A TextBox for date entry like txtDate, but its blank comes from foxORA.GetEmptyDate and its
' events go to objORA. It starts blank with room for ten characters and attaches the calendar
' through Calender. Handlers do nothing while it is read-only or disabled. Value maps the blank
' and unparsable text to the default Date.
Imports System.Windows.Forms

Public Class txtDateORA
    Inherits TextBox

    Sub New()
        MyBase.New()
        MaxLength = 10
        ' This blank is the text that Validated accepts and that Value writes back for an empty
        ' date.
        Text = foxORA.GetEmptyDate()
    End Sub

    Public Sub AddCalenderControl()
        ' Left-aligned text passes 2, and centred or right-aligned text passes 1.
        Calender.AddCalenderControl(Me, CByte(IIf(TextAlign = HorizontalAlignment.Left, 2, 1)))
    End Sub

    Public Sub txtDateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        ' The edit checks read sender late-bound, so they work for any control that raises the
        ' event.
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        objORA.txtDateChanged(e, sender)
    End Sub

    Public Sub txtDateKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        objORA.txtDateKeyDown(e, sender)
    End Sub

    Public Sub txtDateKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        objORA.txtDateKeyPress(e, sender)
    End Sub

    Public Sub txtDateValidated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Validated
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        ' The blank text is compared against foxORA's version, so it passes. Other text that
        ' IsDate rejects beeps and takes the focus back once the focus move under way is done.
        If Not IsDate(sender.text) And Not sender.Text = foxORA.GetEmptyDate() Then
            Beep()
            BeginInvoke(New MethodInvoker(AddressOf Focus))
        End If
    End Sub

    Public Property Value() As Date
        Get
            If IsDate(Text) Then Return CDate(Text)
            ' Text that IsDate rejects, including the blank, returns the default Date value.
            Return Nothing
        End Get

        Set(ByVal Value As Date)
            ' Matching the default Date makes a blank read and its write back form a round trip.
            If Value = Nothing Then Text = foxORA.GetEmptyDate() : Exit Property
            If IsDBNull(Value) Then Text = foxORA.GetEmptyDate() : Exit Property
            ' The Date turns into text by the current culture's format.
            Text = Value
        End Set
    End Property

End Class
