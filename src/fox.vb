''' <summary>
''' String helpers for counting characters, finding the nth match of a text and splitting delimited
''' lists, plus padding, a blank date mask and a membership test. Positions are 1-based, and 0 means
''' not found. At and RAt with an occurrence count both go through _At, which searches forward or
''' backward. GetWordNum uses At to find the delimiters on each side of a word, and GetWordCount
''' counts the words itself. PadC builds on PadL.
''' </summary>
Public Class fox
    ''' <summary>
    ''' Counts exact character matches, so an empty string gives 0.
    ''' </summary>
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

    ''' <summary>
    ''' Turns IndexOf's -1 into 0 and any hit into a 1-based position, so At("b", "abc") is 2.
    ''' </summary>
    Public Shared Function At(ByVal cSearchFor As String, ByVal cSearchIn As String) As Integer
        Return cSearchIn.IndexOf(cSearchFor) + 1
    End Function

    Public Shared Function At(ByVal cSearchFor As String, ByVal cSearchIn As String, _
                        ByVal nOccurence As Integer) As Integer
        Return _At(cSearchFor, cSearchIn, nOccurence, 1)
    End Function

    ''' <summary>
    ''' Mode 1 searches forward from index 0 with IndexOf and restarts one past each hit. Any other
    ''' mode searches backward with LastIndexOf and restarts one before each hit. _At(",", "a,b,c",
    ''' 2, 1) finds indexes 1 and 3 and returns 4. An nOccurence of 0 or less skips the loop and
    ''' returns 0.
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
                ' A match at position 0 leaves nothing before it to search.
                If nStartPos >= 0 Then nStartPos = cSearchIn.LastIndexOf(cSearchFor, nStartPos)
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

    Public Shared Function RAt(ByVal cSearchFor As String, ByVal cSearchIn As String) As Integer
        Return cSearchIn.LastIndexOf(cSearchFor) + 1
    End Function

    Public Shared Function RAt(ByVal cSearchFor As String, ByVal cSearchIn As String, _
                        ByVal nOccurence As Integer) As Integer

        Return _At(cSearchFor, cSearchIn, nOccurence, 0)
    End Function

    ''' <summary>
    ''' A delimiter is added at the end so that the last word also has a closing delimiter. Word n
    ''' lies between delimiters n-1 and n. For "a,bb,c" and n=2, FirstPos is 2 and LastPos is 5, so
    ''' Mid(…, 3, 2) gives "bb". For n=1, occurrence 0 gives FirstPos 0. Adjacent delimiters give an
    ''' empty word.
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
    ''' Counts one word if the text does not start with a delimiter, then one more for every run of
    ''' delimiters that a non-delimiter follows. So ",a,,b," gives 2. An empty string has no
    ''' Chars(0) and throws. The result comes back as a Long boxed in Object.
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
                ' This loop moves i past the whole delimiter run. The For step then also skips the
                ' character that ended the run, which is never a delimiter, so no word start is
                ' missed.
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

    ''' <summary>
    ''' Half of the missing width goes on the left, rounded by Math.Round to the nearest even
    ''' number, and the rest goes on the right. For "ab" at width 7, 5/2 = 2.5 rounds to 2, which
    ''' gives "  ab   ". Text already wider than nResultSize comes back unchanged.
    ''' </summary>
    Public Shared Function PadC(ByVal cExpression As String, _
                            ByVal nResultSize As Integer) As String
        Dim nPadLen As Integer = nResultSize - cExpression.Length
        Dim nPadChar As Integer = System.Math.Round(nPadLen / 2)
        Dim tmp As String

        tmp = PadL(cExpression, cExpression.Length + nPadChar)

        Return tmp.PadRight(nResultSize)
    End Function

    Public Shared Function PadC(ByVal cExpression As String, _
                        ByVal nResultSize As Integer, _
                        ByVal cPaddingChar As Char) As String
        Dim nPadLen As Integer = nResultSize - cExpression.Length
        Dim nPadChar As Integer = System.Math.Round(nPadLen / 2)
        Dim tmp As String

        tmp = PadL(cExpression, cExpression.Length + nPadChar, cPaddingChar)
        Return tmp.PadRight(nResultSize, cPaddingChar)
    End Function

    Public Shared Function PadL(ByVal cExpression As String, _
                        ByVal nResultSize As Integer) As String
        Return cExpression.PadLeft(nResultSize)
    End Function

    Public Shared Function PadL(ByVal cExpression As String, _
                        ByVal nResultSize As Integer, _
                        ByVal cPaddingChar As Char) As String
        Return cExpression.PadLeft(nResultSize, cPaddingChar)
    End Function

    ''' <summary>
    ''' Returns a blank mask with the slashes where a dd/mm/yyyy date has them.
    ''' </summary>
    Public Shared Function GetEmptyDate()
        Return "  /  /    "
    End Function

    '=================================================================
    '   > Nội dung: Kiểm tra giá trị của một biến có nằm trong một dãy 
    '               các biến còn lại không.
    '               ví dụ: specearray = (0,2,3,4,5,13)
    '               InList(item+1, specearray)
    '=================================================================
    Public Shared Function InList(ByVal toExpression As Object, _
                    ByVal ParamArray toItems() As Object) As Boolean
        ' Array.IndexOf compares with Equals, so the boxed types must match too: an Integer 2 does
        ' not match a Long 2.
        InList = Array.IndexOf(toItems, toExpression) > -1
    End Function

End Class
