''' <summary>
''' Number text box that shows its value in Format and passes edits to the shared number handling
''' only while it can be edited.
''' </summary>
Public Class txtNumeric
    Inherits TextBox

    Private cFormat As String = ""

    Public Property Format() As String
        Get
            Return cFormat
        End Get
        Set(ByVal Value As String)
            cFormat = Value
        End Set
    End Property

    Public Sub txtNumericChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.TextChanged
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtNumericChanged(sender, cFormat)
    End Sub

    Public Sub txtNumericKeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        If (sender.ReadOnly Or Not sender.Enabled) Then Exit Sub
        Obj.txtNumericKeyPress(e, sender, cFormat)
    End Sub

    Public Property Value() As Double
        Get
            If IsNumeric(Text) Then Return CDbl(Text)
            Return 0
        End Get
        Set(ByVal Value As Double)
            Text = Trim(Strings.Format(Value, cFormat))
        End Set
    End Property

End Class
