''' <summary>
''' Shared helpers that WinForms event handlers call to give a TextBox or ToolStripTextBox guided
''' input: a fixed-width date field with separator slots at indices 2 and 5, numeric entry
''' reformatted with a VB format string, Enter acting as Tab, and type-ahead completion from a
''' SQLite query. Every helper except txtKeyPressEnter returns at once when the box is read-only or
''' disabled. The date helpers come in pairs, and each "2" variant does the same work on
''' ToolStripTextBox.TextBox. For a date box, KeyDown handles Delete and the arrow jumps, KeyPress
''' overtypes digits, and the Changed helper moves the caret off a separator. No state is kept
''' between calls, because each helper reads everything from the control.
''' </summary>
Public Class Obj

    Public Shared Sub txtDateChanged(ByVal oKey As EventArgs, ByVal oText As TextBox)

        Dim iPos As Object
        Try

            If oText.ReadOnly = True Or oText.Enabled = False Then Exit Sub

            iPos = oText.SelectionStart

            ' Positions 2 and 5 are separator slots, so a caret left there by typing is pushed one
            ' step right; for example, after two digits typed from the start the caret moves from
            ' 2 to 3.
            Select Case iPos
                Case 2
                    oText.SelectionStart = 3
                Case 5
                    oText.SelectionStart = 6
            End Select

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub txtDateChanged2(ByVal oKey As EventArgs, ByVal oText As ToolStripTextBox)

        Dim iPos As Object

        Try

            If oText.TextBox.ReadOnly = True Or oText.TextBox.Enabled = False Then Exit Sub

            iPos = oText.TextBox.SelectionStart

            ' This is the same separator skip as in txtDateChanged, applied to the hosted TextBox.
            Select Case iPos
                Case 2
                    oText.TextBox.SelectionStart = 3
                Case 5
                    oText.TextBox.SelectionStart = 6
            End Select

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Shared Sub txtDateKeyDown(ByVal oKey As KeyEventArgs, ByVal oText As TextBox)

        Dim iPos, iLen As Object
        Dim iX As Object

        Try

            If (oText.ReadOnly = True) Or (oText.Enabled = False) Then Exit Sub

            iPos = oText.SelectionStart
            iLen = oText.SelectionLength

            If oKey.KeyCode = Keys.Delete Then '' Tecla delete 
                iLen = oText.SelectionLength
                ' With no selection, Delete acts on the single character at the caret.
                If iLen = 0 Then iLen = 1
                ' For example, with the caret at 1 and three characters selected, indices 1 and 3
                ' are blanked and index 2 is kept.
                For iX = iPos To iPos + iLen - 1
                    If iX <> 2 Then
                        If iX <> 5 Then
                            ' Remove followed by Insert of a space blanks the slot without
                            ' shortening the text, so the separators stay at 2 and 5.
                            oText.Text = oText.Text.Remove(iX, 1) : oText.Text = oText.Text.Insert(iX, " ")
                        End If
                    End If
                Next
                oText.SelectionStart = iPos
                ' Handled stops the box's own Delete, which would shift the later characters left.
                oKey.Handled = True
            Else
                ' Left from 3 or 6, and Right from 2 or 5, move the caret across the separator
                ' slot.
                If iPos = 3 And oKey.KeyCode = Keys.Left Then '' Ponerse al lado izquierdo de separador 
                    oText.SelectionStart = 2
                ElseIf iPos = 6 And oKey.KeyCode = Keys.Left Then ''Ponerse al lado izquierdo de separador 
                    oText.SelectionStart = 5
                ElseIf iPos = 2 And oKey.KeyCode = Keys.Right Then
                    oText.SelectionStart = 3
                ElseIf iPos = 5 And oKey.KeyCode = Keys.Right Then
                    oText.SelectionStart = 6
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub txtDateKeyDown2(ByVal oKey As KeyEventArgs, ByVal oText As ToolStripTextBox)

        Dim iPos, iLen As Object
        Dim iX As Object

        Try

            If oText.TextBox.ReadOnly = True Or oText.TextBox.Enabled = False Then Exit Sub

            iPos = oText.TextBox.SelectionStart
            iLen = oText.TextBox.SelectionLength

            If oKey.KeyCode = Keys.Delete Then '' Tecla delete 
                iLen = oText.TextBox.SelectionLength
                If iLen = 0 Then iLen = 1
                ' This is the same blanking as in txtDateKeyDown, done on the hosted TextBox.
                For iX = iPos To iPos + iLen - 1
                    If iX <> 2 Then
                        If iX <> 5 Then
                            oText.TextBox.Text = oText.TextBox.Text.Remove(iX, 1) : oText.TextBox.Text = oText.TextBox.Text.Insert(iX, " ")
                        End If
                    End If
                Next
                oText.TextBox.SelectionStart = iPos
                oKey.Handled = True
            Else
                If iPos = 3 And oKey.KeyCode = Keys.Left Then '' Ponerse al lado izquierdo de separador 
                    oText.TextBox.SelectionStart = 2
                ElseIf iPos = 6 And oKey.KeyCode = Keys.Left Then ''Ponerse al lado izquierdo de separador 
                    oText.TextBox.SelectionStart = 5
                ElseIf iPos = 2 And oKey.KeyCode = Keys.Right Then
                    oText.TextBox.SelectionStart = 3
                ElseIf iPos = 5 And oKey.KeyCode = Keys.Right Then
                    oText.TextBox.SelectionStart = 6
                End If
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub txtDateKeyPress(ByRef oKey As System.Windows.Forms.KeyPressEventArgs, ByVal oText As TextBox)

        Dim iPos As Object

        Try

            If (oText.ReadOnly = True) Or (oText.Enabled = False) Then Exit Sub

            iPos = oText.SelectionStart

            ' Only digits pass, and only outside slots 2 and 5; every other key is swallowed,
            ' Backspace included.
            If Not ((oKey.KeyChar >= "0" And oKey.KeyChar <= "9") And iPos <> 2 And iPos <> 5) Then
                ' Teclas NO permitidas
                oKey.Handled = True
                Exit Sub
            End If

            ' Removing the character at the caret before the default handling inserts the digit
            ' gives overtype, so the length stays fixed. At the end of the text Remove throws, the
            ' Catch ignores it, and the digit is simply appended.
            oText.Text = oText.Text.Remove(iPos, 1)
            oText.SelectionStart = iPos

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub txtDateKeyPress2(ByRef oKey As System.Windows.Forms.KeyPressEventArgs, ByVal oText As ToolStripTextBox)

        Dim iPos As Object

        Try

            If oText.TextBox.ReadOnly = True Or oText.TextBox.Enabled = False Then Exit Sub

            iPos = oText.TextBox.SelectionStart

            If Not ((oKey.KeyChar >= "0" And oKey.KeyChar <= "9") And iPos <> 2 And iPos <> 5) Then
                ' Teclas NO permitidas
                oKey.Handled = True
                Exit Sub
            End If

            ' The overtype works as in txtDateKeyPress, on the hosted TextBox.
            oText.TextBox.Text = oText.TextBox.Text.Remove(iPos, 1)
            oText.TextBox.SelectionStart = iPos

        Catch ex As Exception
        End Try

    End Sub

    Public Shared Sub txtKeyPressEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter is turned into a Tab keystroke so focus moves on, but the Enter key itself is not
        ' marked handled.
        If e.KeyChar = ChrW(Keys.Enter) Then ' Si se presiona enter entonces envia tab
            SendKeys.Send("{Tab}")
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the box's text through Format with cFormat and tries to keep the caret where the
    ''' user was typing. Any conversion or format failure is swallowed and leaves the text
    ''' unchanged.
    ''' </summary>
    Public Shared Sub txtNumericChanged(ByRef oText As TextBox, ByVal cFormat As String)

        Dim cValor As String
        Dim iI As Byte
        Dim [iF] As Byte

        If (oText.ReadOnly = True) Or (oText.Enabled = False) Then Exit Sub

        cValor = Trim(oText.Text)

        If oText.SelectionStart < 0 Then oText.SelectionStart = 0

        ' For example, typing "7" into a box with format "0.00" gives "7.00", and InStr returns 2,
        ' so the caret sits at 1, just after the 7.
        If Len(cValor) = 1 AndAlso InStr(cFormat, ".") > 0 Then
            Try
                oText.Text = Trim(Format(Val(cValor), cFormat))
                oText.SelectionStart = InStr(oText.Text, ".") - 1
            Catch
            End Try
        ElseIf Trim(oText.Text) = "" Then
            Try
                oText.Text = Trim(Format(0, cFormat))
                If InStr(oText.Text, ".") > 0 Then
                    oText.SelectionStart = InStr(oText.Text, ".") - 1
                End If
            Catch
            End Try
        Else
            ' The caret is kept the same number of characters from the end. For example, "1234"
            ' with the caret at 4 and format "#,##0" becomes "1,234" with the caret at 4 + 5 - 4 =
            ' 5.
            [iF] = oText.SelectionStart
            iI = oText.Text.Length
            Try
                If InStr(oText.Text, "-") > 0 Then
                    ' The minus sign is stripped before CDbl and put back in front, so a "-"
                    ' anywhere in the text makes the value negative.
                    oText.Text = "-" & Trim(Format(CDbl(oText.Text.Replace(" ", "").Replace("-", "")), cFormat))
                Else
                    oText.Text = Trim(Format(CDbl(oText.Text.Replace(" ", "")), cFormat))
                End If
                oText.SelectionStart = ([iF] + oText.Text.Length) - iI
            Catch
            End Try
        End If

    End Sub

    Public Shared Sub txtNumericKeyPress(ByVal oKey As System.Windows.Forms.KeyPressEventArgs, ByRef oText As TextBox, ByVal cFormat As String)

        Dim iP As Byte
        Dim iL As Integer
        Dim cValor As String

        On Error GoTo _ERROR

        If (oText.ReadOnly = True) Or (oText.Enabled = False) Then Exit Sub

        iP = oText.SelectionStart()

        ' When the box is full, a digit overwrites instead of inserting. For example, "12345" with
        ' the caret at 2 and 9 pressed gives "12" & "9" & "45" = "12945". A selection of n
        ' characters is replaced as a whole, and every non-digit key, Backspace included, is
        ' blocked.
        If Len(oText.Text) = oText.MaxLength Then

            If (oKey.KeyChar >= "0" And oKey.KeyChar <= "9") Then

                iL = oText.SelectionLength()
                If iL > 0 Then iL = iL - 1

                cValor = oText.Text
                cValor = Left(cValor, iP) & oKey.KeyChar & Right(cValor, Len(cValor) - iP - 1 - iL)
                oText.Text = cValor
                oText.SelectionStart = iP + 1
            End If

            oKey.Handled = True
            Exit Sub
        End If

        ' A minus is accepted once and always goes in front of the text; a second "-" falls
        ' through to the final branch and is blocked.
        If oKey.KeyChar = "-" And InStr(oText.Text, "-") <= 0 Then
            oKey.Handled = True
            oText.Text = "-" + Trim(oText.Text)

        ElseIf InStr(oText.Text, ".") > 0 And iP >= InStr(oText.Text, ".") And (oKey.KeyChar >= "0" And oKey.KeyChar <= "9") Then
            ' InStr is 1-based, so iP >= its result means the caret is right of the decimal point,
            ' where a digit overwrites the character at the caret.
            oKey.Handled = True
            cValor = oText.Text

            ' For example, "1.50" with the caret at 2 and 7 pressed gives "1.70" with the caret at
            ' 3, while the caret at 3 gives "1.57" with the caret left at 3.
            If Len(cValor) - oText.SelectionStart > 1 Then

                oText.Text = Trim(Left(cValor, iP)) & Trim(oKey.KeyChar) & Trim(Right(oText.Text, Len(cValor) - iP - 1))
                oText.SelectionStart = iP + 1
            Else
                oText.Text = Trim(Left(cValor, iP)) & Trim(oKey.KeyChar)
                oText.SelectionStart = iP
            End If

        Else
            ' Outside those cases only Backspace and digits reach the box.
            If Not (oKey.KeyChar = ChrW(Keys.Back) Or (oKey.KeyChar >= "0" And oKey.KeyChar <= "9")) Then ' backspace
                oKey.Handled = True
            End If

            If oKey.KeyChar = "." And InStr(cFormat, ".") > 0 Then
                ' The "." key itself is blocked, but when the format has decimals the caret jumps
                ' just past the existing point, or to 0 if the text has none.
                oText.SelectionStart = InStr(oText.Text, ".")
            End If

        End If

        Exit Sub

' A runtime error ends the handler quietly, and the key keeps whatever Handled value it already
' had.
_ERROR:
        Exit Sub

    End Sub

    ''' <summary>
    ''' Offers completion while the user types: on a digit, numpad digit or letter key, it fetches
    ''' the first cId row from cTable matching cKey in cOrder order. It then fills the box with that
    ''' value, selecting the part not yet typed. Because this runs on KeyDown, the match is tested
    ''' against the text before the pressed key is added.
    ''' </summary>
    Public Shared Sub IObject(ByVal oKey As System.Windows.Forms.KeyEventArgs, ByVal toConn As System.Data.SQLite.SQLiteConnection, ByVal oII As TextBox, ByVal cId As String, ByVal cTable As String, ByVal cKey As String, ByVal cOrder As String)

        Dim nKey As Object
        Dim cSql As String

        If (oII.ReadOnly = True) Or (oII.Enabled = False) Then Exit Sub

        nKey = oKey.KeyCode
        If (nKey >= Keys.D0 And nKey <= Keys.D9) Or (nKey >= Keys.NumPad0 And nKey <= Keys.NumPad9) Or (nKey >= Keys.A And nKey <= Keys.Z) Then
            ' cKey is placed in the statement as the whole WHERE condition, so the caller supplies
            ' the filter.
            cSql = "SELECT TOP 1 " & cId & " AS cId FROM " & cTable & " WHERE " & cKey & " ORDER BY " & cOrder
            Dim oDts As New DataSet
            sqlite.SQLRetrieve(toConn, cSql, "qrGetIdtemp", oDts)
            If oDts.Tables("qrGetIdtemp").Rows.Count > 0 Then
                Dim cIdFound As Object = Trim(oDts.Tables("qrGetIdtemp").Rows(0).Item("cId"))
                Dim cTyped As Object
                ' Completion happens only when the found value is longer than the typed text and
                ' starts with it. For example, "AB" and "ABC01" give the text "ABC01" with 3
                ' characters selected from index 2, so further typing overwrites the suggestion.
                If Len(cIdFound) > Len(Trim(oII.Text)) Then
                    If Left(cIdFound, Len(Trim(oII.Text))) = Trim(oII.Text) And Not oII.Text = "" Then
                        cTyped = RTrim(oII.Text) : oII.Text = cIdFound : oII.Refresh()
                        If oII.SelectionStart < Len(cTyped) Then
                            oII.SelectionStart = Len(cTyped)
                            oII.SelectionLength = Len(RTrim(cIdFound)) - Len(cTyped)
                        End If
                    End If
                End If
                oDts = Nothing
            End If
        End If
    End Sub

End Class
