' Counts characters, finds the nth match of a text and splits delimited lists, with 1-based
' positions and 0 meaning not found. ExportORA uses GetWordCount and GetWordNum to walk its
' comma-separated field, header, format and width lists. GetWordNum finds the delimiters on each
' side of a word through the three-argument At, which calls _At in forward mode.
Imports System.Data.OracleClient
Imports System.Data.SqlClient

Public Class foxORA
    Public Shared Function Occurs(ByVal tcChar As Char, ByVal cExpression As String) As Integer
        Dim nOccur As Integer = 0
        Dim i As Integer
        For i = 0 To cExpression.Length - 1
            If cExpression.Chars(i) = tcChar Then
                nOccur = nOccur + 1
            End If
        Next

        Return nOccur
    End Function

    Public Shared Function At(ByVal cSearchFor As String, ByVal cSearchIn As String) As Integer
        Return cSearchIn.IndexOf(cSearchFor) + 1
    End Function


    Public Shared Function At(ByVal cSearchFor As String, ByVal cSearchIn As String, _
                        ByVal nOccurence As Integer) As Integer

        Return _At(cSearchFor, cSearchIn, nOccurence, 1)
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the nOccurence-th match, searching forward in mode 1 and
    ''' backward otherwise. It returns 0 when there are fewer matches or when nOccurence is 0 or
    ''' less.
    ''' </summary>
    Private Shared Function _At(ByVal cSearchFor As String, ByVal cSearchIn As String, _
                            ByVal nOccurence As Integer, ByVal nMode As Integer) As Integer
        Dim i As Integer = 0
        Dim nCount As Integer = 0
        Dim nStartPos As Integer = 0
        If nMode = 1 Then
            nStartPos = 0
        Else
            nStartPos = cSearchIn.Length
        End If
        For i = 1 To nOccurence
            If nMode = 1 Then
                nStartPos = cSearchIn.IndexOf(cSearchFor, nStartPos)
            Else
                nStartPos = cSearchIn.LastIndexOf(cSearchFor, nStartPos)
            End If
            If nStartPos < 0 Then
                Exit For
            End If
            nCount = nCount + 1
            If nCount = nOccurence Then
                Return nStartPos + 1
            Else
                If nMode = 1 Then
                    nStartPos = nStartPos + 1
                Else
                    nStartPos = nStartPos - 1
                End If
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' For "x, y ,z" and n=2, the padded text "x, y ,z," has its delimiters at 2 and 6, so the
    ''' result is " y ". ExportORA trims it afterwards.
    ''' </summary>
    Public Shared Function GetWordNum(ByVal cString As String, ByVal nWordPosition As Integer, _
                            ByVal cDelimiter As Char) As String
        Dim FirstPos As Integer
        Dim LastPos As Integer

        cString &= cDelimiter
        FirstPos = At(cDelimiter, cString, nWordPosition - 1)
        LastPos = At(cDelimiter, cString, nWordPosition)

        Return Mid(cString, FirstPos + 1, LastPos - 1 - FirstPos)
    End Function

    ''' <summary>
    ''' Delimiter runs count as one separator, so "a,,b" gives 2 while GetWordNum still sees an
    ''' empty second word. An empty string throws at Chars(0).
    ''' </summary>
    Public Shared Function GetWordCount(ByVal cString As String, ByVal cDelimiter As Char)
        Dim nWord As Long = 0
        Dim nCharCount As Long = cString.Length
        Dim i As Integer

        If cString.Chars(0) <> cDelimiter Then
            nWord = nWord + 1
        End If

        For i = 0 To cString.Length - 1
            If cString.Chars(i) = cDelimiter Then
                Do
                    i = i + 1
                    If i >= nCharCount Then
                        Exit Do
                    ElseIf cString.Chars(i) <> cDelimiter Then
                        nWord = nWord + 1
                        Exit Do
                    End If
                Loop
            End If
        Next

        Return nWord
    End Function

    Public Shared Function GetEmptyDate()
        Return "  /  /    "
    End Function
End Class
