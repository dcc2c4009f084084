''' <summary>
''' Closes the form holding this grid when Enter is pressed, and passes every other key to the
''' DataGrid.
''' </summary>
Public Class gridLookupORA
    Inherits System.Windows.Forms.DataGrid
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If msg.WParam.ToInt32 = Keys.Enter Then
            Me.FindForm.Close()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
