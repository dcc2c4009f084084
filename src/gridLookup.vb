Public Class gridLookup
    Inherits System.Windows.Forms.DataGrid
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Enter ends the form holding this grid with OK, as the select button does, instead of
        ' moving rows.
        If msg.WParam.ToInt32 = Keys.Enter Then
            Me.FindForm.DialogResult = DialogResult.OK
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
