Imports System.Data.OracleClient
''' <summary>
''' Shared helpers that keep a TextBox in a fixed-position date mask or in a numeric format. Each
''' handler returns at once when the box is read-only or disabled, so locked fields are never
''' rewritten.
''' </summary>
Public Class ObjORA
    Public Shared Sub txtDateChanged(ByVal oKey As System.EventArgs, ByVal oText As TextBox)
        Try
            If oText.ReadOnly Or Not oText.Enabled Then
                Exit Sub
            End If

            ' Positions 2 and 5 are separator slots. When the caret lands on one, it is pushed one
            ' place right. For example, after the second digit is typed the caret at 2 moves to 3.
            Select Case oText.SelectionStart
                Case 2
                    oText.SelectionStart = 3
                Case 5
                    oText.SelectionStart = 6
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The text length stays constant so every character keeps its position relative to the
    ''' separator slots at 2 and 5.
    ''' </summary>
    Public Shared Sub txtDateKeyDown(ByVal oKey As System.Windows.Forms.KeyEventArgs, ByVal oText As TextBox)

        Dim i, Beg, Len As Object
        Try
            If oText.ReadOnly Or Not oText.Enabled Then
                Exit Sub
            End If
            Beg = oText.SelectionStart
            Len = oText.SelectionLength
            ' Delete blanks the selection, or only the character after the caret when nothing is
            ' selected (Len becomes 1). Each character is replaced by a space rather than removed,
            ' and slots 2 and 5 are skipped. For example, caret 3 with no selection turns only
            ' index 3 into a space.
            If oKey.KeyCode = Keys.Delete Then
                Len = oText.SelectionLength
                If Len = 0 Then
                    Len = 1
                End If
                For i = Beg To Beg + Len - 1
                    If Not i = 2 And Not i = 5 Then
                        oText.Text = oText.Text.Remove(i, 1)
                        oText.Text = oText.Text.Insert(i, " ")
                    End If
                Next
                oText.SelectionStart = Beg
                ' Handled stops the TextBox from also deleting the character with its default
                ' behaviour.
                oKey.Handled = True
                Exit Sub
            End If
            ' Left at 3 or 6 and Right at 2 or 5 reposition the caret across a separator slot.
            ' Handled is not set, so the key's own caret movement still applies afterwards.
            If Beg = 3 And oKey.KeyCode = Keys.Left Then
                oText.SelectionStart = 2
            ElseIf Beg = 6 And oKey.KeyCode = Keys.Left Then
                oText.SelectionStart = 5
            ElseIf Beg = 2 And oKey.KeyCode = Keys.Right Then
                oText.SelectionStart = 3
            ElseIf Beg = 5 And oKey.KeyCode = Keys.Right Then
                oText.SelectionStart = 6
            End If

        Catch ex As Exception

        End Try


    End Sub

    Public Shared Sub txtDateKeyPress(ByRef oKey As System.Windows.Forms.KeyPressEventArgs, ByVal oText As TextBox)
        Dim Beg As Object
        Try
            If oText.ReadOnly Or Not oText.Enabled Then
                Exit Sub
            End If
            Beg = oText.SelectionStart
            ' Only digits typed outside slots 2 and 5 get through. Every other key, Backspace
            ' included, is swallowed.
            If Not ((oKey.KeyChar >= "0" And oKey.KeyChar <= "9") And Not Beg = 2 And Not Beg = 5) Then
                oKey.Handled = True
                Exit Sub
            End If
            ' The character at the caret is removed before the default insert, so the digit
            ' overwrites instead of shifting the mask. For example, "12/34/5678" with caret 3 and
            ' key 9 gives "12/94/5678". At the end of the text Remove throws, the exception is
            ' ignored, and the digit is simply appended.
            oText.Text = oText.Text.Remove(Beg, 1)
            oText.SelectionStart = Beg
        Catch ex As Exception

        End Try

    End Sub

    Public Shared Sub txtKeyPressEnter(ByVal sender As Object, _
                       ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Enter is turned into a Tab keystroke so focus moves to the next control. The Enter key
        ' press itself is not marked handled.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
            SendKeys.Send("{Tab}")
        End If

    End Sub

    Public Shared Sub txtNumericChanged(ByRef oText As TextBox, ByVal cFormat As String)
        If oText.ReadOnly Or Not oText.Enabled Then
            Exit Sub
        End If
        Dim cValor As String

        Dim Beg As Byte
        Dim Len As Byte

        cValor = Trim(oText.Text)

        If oText.SelectionStart < 0 Then
            oText.SelectionStart = 0
        End If
        'Se existe somente um dígito no formato passado como parâmetro ou no texto
        'do campo então exibe o texto formatado e posiciona o cursor antes do decimal
        'e retorna, assim obterá formanto desejado, ex: 0.00 ou ZZ.ZZZ.
        If Microsoft.VisualBasic.Len(cValor) = 1 And InStr(cFormat, ".") > 0 Then
            Try
                oText.Text = Trim(Format(Val(cValor), cFormat))
                ' InStr is 1-based, so subtracting 1 puts the caret just before the point. For
                ' example, "5" with "0.00" becomes "5.00" and the caret goes to 1.
                oText.SelectionStart = InStr(oText.Text, ".") - 1

            Catch
            End Try
            Exit Sub

        End If
        ' Empty text becomes the format applied to zero.
        If Trim(oText.Text) = "" Then
            Try
                oText.Text = Trim(Format(0, cFormat))
                If InStr(oText.Text, ".") > 0 Then
                    oText.SelectionStart = InStr(oText.Text, ".") - 1
                End If

            Catch
            End Try
            Exit Sub

        Else
            Beg = oText.SelectionStart
            Len = oText.Text.Length
            Try
                ' Spaces and every minus sign are stripped before CDbl, and a single minus is put
                ' back in front. A sign typed anywhere therefore ends up leading. Text that CDbl
                ' rejects is left unchanged.
                If InStr(oText.Text, "-") > 0 Then
                    oText.Text = "-" + Trim(Format(CDbl(oText.Text.Replace(" ", "").Replace("-", "")), cFormat))
                Else
                    oText.Text = Trim(Format(CDbl(oText.Text.Replace(" ", "")), cFormat))
                End If
                ' The caret is shifted by the change in length, keeping its distance from the end.
                ' For example, "12" with caret 2 and format "0.00" gives "12.00" with caret
                ' 2+5-2=5.
                oText.SelectionStart = (Beg + oText.Text.Length - Len)

            Catch
            End Try
        End If
    End Sub

    Public Shared Sub txtNumericKeyPress(ByVal oKey As System.Windows.Forms.KeyPressEventArgs, ByRef oText As TextBox, ByVal cFormat As String)
        Dim cValor As String
        Dim Len As Integer
        Dim Beg As Byte
        Dim oTmp As String
        Try
            If oText.ReadOnly Or Not oText.Enabled Then
                Exit Sub
            End If
            Beg = oText.SelectionStart
            ' When the box is full, a digit overwrites instead of inserting and every other key is
            ' dropped. For example, "123.45" with caret 1 and key 9 gives Left "1" + "9" +
            ' Right(6-1-1-0) "3.45" = "193.45". A selection of n characters is replaced by the one
            ' digit.
            If Microsoft.VisualBasic.Len(oText.Text) = oText.MaxLength Then 'maxlength do textBox.
                If (oKey.KeyChar >= "0" And oKey.KeyChar <= "9") Then
                    Len = oText.SelectionLength
                    If Len > 0 Then
                        Len = Len - 1
                    End If
                    cValor = oText.Text
                    cValor = Microsoft.VisualBasic.Left(cValor, Beg) & oKey.KeyChar & Microsoft.VisualBasic.Right(cValor, Microsoft.VisualBasic.Len(cValor) - Beg - 1 - Len)
                    oText.Text = cValor
                    oText.SelectionStart = Beg + 1
                End If
                oKey.Handled = True
                Exit Sub
            Else
                ' A minus is accepted only if none exists yet, and it is always prefixed to the
                ' trimmed text.
                If (oKey.KeyChar = "-") And InStr(oText.Text, "-") <= 0 Then 'apenas um sinal negativo
                    oKey.Handled = True
                    oText.Text = "-" & Trim(oText.Text)
                    Exit Sub
                Else
                    ' Digits typed at or after the decimal point overwrite instead of insert. For
                    ' example, "12.50" with caret 3 and key 7 gives "12.70" and caret 4. At the
                    ' last position (caret 4) the tail is replaced, giving "12.57" with caret
                    ' staying at 4.
                    If InStr(oText.Text, ".") > 0 And Beg >= InStr(oText.Text, ".") And _
                                (oKey.KeyChar >= "0" And oKey.KeyChar <= "9") Then 'substitui dígitos
                        oKey.Handled = True
                        oTmp = oText.Text
                        If Microsoft.VisualBasic.Len(oTmp) - oText.SelectionStart > 1 Then
                            oText.Text = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Left(oTmp, Beg)) & _
                            Microsoft.VisualBasic.Trim(oKey.KeyChar) & Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Right(oText.Text, Microsoft.VisualBasic.Len(oTmp) - Beg - 1))
                            oText.SelectionStart = Beg + 1
                        Else
                            oText.Text = Microsoft.VisualBasic.Trim(Microsoft.VisualBasic.Left(oTmp, Beg)) & _
                            Microsoft.VisualBasic.Trim(oKey.KeyChar)
                            oText.SelectionStart = Beg

                        End If
                        Exit Sub

                    End If
                    ' Remaining keys pass only if they are Backspace or a digit. '.' is therefore
                    ' handled here and never inserted.
                    If Not (oKey.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Back) Or (oKey.KeyChar >= "0" And oKey.KeyChar <= "9")) Then
                        oKey.Handled = True
                    End If
                End If
            End If
            If oKey.KeyChar = "." And InStr(cFormat, ".") > 0 Then 'Campo permite decimal, formata para decimal.
                ' A '.' keystroke jumps the caret just past the existing point. If the text has no
                ' point, InStr returns 0 and the caret goes to the start.
                oText.SelectionStart = InStr(oText.Text, ".")
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On a letter or digit key, one row is looked up using cKey as the whole WHERE condition and
    ''' cOrder as the ordering. If the found identifier extends the typed text, it fills the box and
    ''' the completed tail is selected, so further typing replaces it.
    ''' </summary>
    Public Shared Sub IObject(ByVal oKey As System.Windows.Forms.KeyEventArgs, ByVal toConn As OracleConnection, ByVal oII As TextBox, ByVal cId As String, ByVal cTable As String, ByVal cKey As String, ByVal cOrder As String)
        Dim nKey As Object

        If oII.ReadOnly Or Not oII.Enabled Then
            Exit Sub
        End If
        nKey = oKey.KeyCode
        If ((nKey >= Keys.D0 And nKey <= Keys.D9) Or (nKey >= Keys.NumPad0 And nKey <= Keys.NumPad9) Or (nKey >= Keys.A And nKey <= Keys.Z)) Then
            Dim oDs As DataSet, cIdFound As Object, cSql As String
            'Carrega valor para coluna "IDENTIFICADOR"
            cSql = "SELECT TOP 1 " & cId & " AS cId FROM " & cTable & " WHERE " & cKey & " ORDER BY " & cOrder
            oDs = New DataSet
            ' The result is read back from the table named "qrGetIdtemp" in oDs, so that name must
            ' match on both lines.
            Oracle.ORARetrieve(toConn, cSql, "qrGetIdtemp", oDs)
            If oDs.Tables("qrGetIdtemp").Rows.Count > 0 Then
                cIdFound = Trim(oDs.Tables("qrGetIdtemp").Rows(0).Item("cId"))
                ' Completion requires non-empty text that is a strict prefix of the found id. For
                ' example, typed "AB" and found "ABC12" gives text "ABC12" with caret 2 and
                ' selection length 3.
                If (Len(cIdFound) > Len(Trim(oII.Text))) And Microsoft.VisualBasic.Left(cIdFound, Len(Trim(oII.Text))) = Trim(oII.Text) And Not (oII.Text = "") Then
                    Dim cTyped As Object
                    cTyped = RTrim(oII.Text)
                    oII.Text = cIdFound
                    oII.Refresh()
                    ' The selection is set only when the caret sits inside the typed part, for
                    ' example after assigning Text has moved it back.
                    If oII.SelectionStart < Len(cTyped) Then
                        oII.SelectionStart = Len(cTyped)
                        oII.SelectionLength = Len(RTrim(cIdFound)) - Len(cTyped)
                    End If
                End If
                oDs = Nothing
            End If
        End If
    End Sub

End Class
