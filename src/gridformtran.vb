' Changes DataGrid key handling so Enter, and leaving an edit with Up, Down, PageUp or PageDown,
' send Tab. Cells whose text box is disabled are skipped by sending a further Tab.
Imports System

Public Class gridformtran
    Inherits System.Windows.Forms.DataGrid

    Private Sub grdCurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CurrentCellChanged
        Try
            ' Reads the style from the first table style only; errors, such as having no table
            ' styles, are ignored.
            If Me.TableStyles(0).GridColumnStyles(Me.CurrentCell.ColumnNumber).GetType Is GetType(System.Windows.Forms.DataGridTextBoxColumn) Then
                Dim myDataGridTextBoxColumn As System.Windows.Forms.DataGridTextBoxColumn = CType(Me.TableStyles(0).GridColumnStyles(Me.CurrentCell.ColumnNumber), System.Windows.Forms.DataGridTextBoxColumn)
                If myDataGridTextBoxColumn.TextBox.Enabled Then

                Else


                    ' The Tab goes through the message queue, so focus moves on after this handler
                    ' returns.
                    System.Windows.Forms.SendKeys.Send("{Tab}")
                End If
            End If
        Catch ex As Exception


        End Try

    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim lastRow As Integer
        If msg.WParam.ToInt32 = Keys.Enter Then
            System.Windows.Forms.SendKeys.Send("{Tab}")
            Return True
        End If
        If msg.WParam.ToInt32 = Keys.Down Or msg.WParam.ToInt32 = Keys.Up Or msg.WParam.ToInt32 = Keys.PageDown Or msg.WParam.ToInt32 = Keys.PageUp Then
            lastRow = Me.CurrentRowIndex
            With Me
                ' Commits the edit on the current row. On success the key becomes a Tab and is
                ' consumed; otherwise the base grid handles it.
                If .EndEdit(TableStyles(0).GridColumnStyles(CurrentCell.ColumnNumber), lastRow, False) Then
                    System.Windows.Forms.SendKeys.Send("{Tab}")
                    Return True
                End If
            End With
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
End Class
