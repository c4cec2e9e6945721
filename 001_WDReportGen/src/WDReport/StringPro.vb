Option Strict Off
Option Explicit On

' String helpers of the suite's script and command-line parsers, shared by WDReportGen and instdll.
Namespace WDReport
Module StringPro

    ''' <summary>
    ''' Moves lngPos (1-based) past spaces, tabs, line feeds and carriage returns. It stops on the
    ''' first other character, or one past the end. A position already beyond the string is left as
    ''' it is.
    ''' </summary>
    Public Sub SkipSpace(ByVal strSentence As String, ByRef lngPos As Integer)
        Dim lngLength As Integer
        Dim char1 As String 'Current Char in Sentence

        lngLength = Len(strSentence)

        Do While lngPos <= lngLength
            char1 = Mid(strSentence, lngPos, 1)
            If (char1 = " " Or char1 = vbTab Or _
                char1 = vbLf Or char1 = vbCr) And _
                lngPos <= lngLength Then
                lngPos = lngPos + 1
            Else
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Reads one command-line word from lngPos and leaves lngPos on the character that ended it.
    ''' Whitespace ends the word only outside quotes, and quotes switch the quoted state. For
    ''' example, at position 1 of "a b" c with blnQuotation False, the result is a b and lngPos ends
    ''' at 6, on the space before c.
    ''' </summary>
    Public Function strGetWordInCmdLine(ByRef strSentence As String, ByRef lngPos As Integer, ByRef blnQuotation As Boolean) As String
        Dim blnQuote As Boolean
        Dim char1 As String 'Current Char in Sentence
        Dim char2 As String 'Next Char in Sentence

        Call SkipSpace(strSentence, lngPos)
        blnQuote = False
        strGetWordInCmdLine = ""

        Do While lngPos <= Len(strSentence)
            char1 = Mid(strSentence, lngPos, 1)
            Select Case char1
                Case " ", vbTab, vbLf, vbCr
                    If blnQuote = True Then
                        strGetWordInCmdLine = strGetWordInCmdLine & char1
                    Else
                        Exit Do
                    End If
                Case """" 'Quotation Mark
                    If blnQuote = True Then
                        'Check the coming char after quotation marks
                        blnQuote = False
                        ' With blnQuotation, a closing quote is kept only when whitespace or the
                        ' end of the string follows it. A quote that closes in mid-word is
                        ' dropped.
                        If blnQuotation = True Then
                            If lngPos + 1 <= Len(strSentence) Then
                                char2 = Mid(strSentence, lngPos + 1, 1)
                                If char2 = " " Or char2 = vbTab Or char2 = vbLf Or _
                                    char2 = vbCr Then
                                    strGetWordInCmdLine = strGetWordInCmdLine & char1
                                End If
                            Else
                                strGetWordInCmdLine = strGetWordInCmdLine & char1
                            End If
                        End If
                    Else
                        blnQuote = True
                        ' The opening quote is kept only when it starts the word; a quote opened
                        ' in mid-word is dropped.
                        If blnQuotation = True And strGetWordInCmdLine = "" Then
                            strGetWordInCmdLine = char1
                        End If
                    End If
                Case "\" 'Back Slash
                    ' A backslash before a quote steps onto the quote and adds it as a plain
                    ' character, without switching the quoted state. Any other backslash is kept.
                    If lngPos + 1 <= Len(strSentence) Then
                        If Asc(Mid(strSentence, lngPos + 1, 1)) = 34 Then
                            lngPos = lngPos + 1
                            char1 = """"
                        End If
                    End If
                    strGetWordInCmdLine = strGetWordInCmdLine & char1
                Case Else
                    strGetWordInCmdLine = strGetWordInCmdLine & char1
            End Select
            lngPos = lngPos + 1
        Loop
    End Function

    ' Returns the next word of a script line: one of = ( ) , or /*, a quoted "..." or [...] value
    ' (its quotes kept when blnQuotation is True), or a run of other characters. "" at the end.
    Public Function strGetWordBySymbol(ByRef strSentence As String, ByRef lngPos As Integer, ByVal blnQuotation As Boolean) As String
        Dim char1 As String
        Dim lngEnd As Integer

        strGetWordBySymbol = ""
        Call SkipSpace(strSentence, lngPos)
        If lngPos > Len(strSentence) Then Exit Function
        char1 = Mid(strSentence, lngPos, 1)
        ' Each of these symbols is returned as a word of its own, even with no space around it.
        If InStr("=(),", char1) > 0 Then
            lngPos = lngPos + 1
            Return char1
        ElseIf Mid(strSentence, lngPos, 2) = "/*" Then
            lngPos = lngPos + 2
            Return "/*"
        ElseIf char1 = """" Or char1 = "[" Then
            lngEnd = InStr(lngPos + 1, strSentence, IIf(char1 = "[", "]", """"))
            ' An unclosed quote or bracket runs to the end of the line, and lngPos goes one past
            ' the end.
            If lngEnd = 0 Then lngEnd = Len(strSentence)
            strGetWordBySymbol = Mid(strSentence, lngPos, lngEnd - lngPos + 1)
            lngPos = lngEnd + 1
            If Not blnQuotation Then strGetWordBySymbol = strTrimQuotation(strGetWordBySymbol)
            Exit Function
        End If
        Do While lngPos <= Len(strSentence)
            char1 = Mid(strSentence, lngPos, 1)
            If InStr(" " & vbTab & vbCr & vbLf & "=(),", char1) > 0 Or Mid(strSentence, lngPos, 2) = "/*" Then Exit Do
            strGetWordBySymbol = strGetWordBySymbol & char1
            lngPos = lngPos + 1
        Loop
    End Function

    ' Removes one pair of wrapping quotation marks or square brackets.
    Public Function strTrimQuotation(ByVal strWord As String) As String
        If Len(strWord) >= 2 And ((Left(strWord, 1) = """" And Right(strWord, 1) = """") Or _
                                  (Left(strWord, 1) = "[" And Right(strWord, 1) = "]")) Then
            Return Mid(strWord, 2, Len(strWord) - 2)
        End If
        Return strWord
    End Function

    ' Splits a comma list such as A2,,"C 2" into astrItems (quotes removed); intCount gets the
    ' number of items, 0 for an empty list.
    Public Sub SplitList(ByVal strList As String, ByRef intCount As Integer, ByRef astrItems() As String)
        Dim lngPos As Integer = 1
        Dim strWord As String

        intCount = 0
        ' A blank list leaves intCount at 0 and astrItems unchanged.
        If Trim(strList) = "" Then Exit Sub
        astrItems(0) = ""
        Do
            strWord = strGetWordBySymbol(strList, lngPos, True)
            If strWord = "" Then Exit Do
            If strWord = "," Then
                ' Once the last slot of astrItems has been started, a further comma ends the
                ' split, so items beyond the array are dropped.
                If intCount >= UBound(astrItems) Then Exit Do
                intCount = intCount + 1
                astrItems(intCount) = ""
            Else
                ' Words between two commas are joined, so the spaces between them vanish. For
                ' example, A 2 gives A2, while a quoted "C 2" keeps its space.
                astrItems(intCount) = astrItems(intCount) & strTrimQuotation(strWord)
            End If
        Loop
        ' The count is one more than the commas read. A2,,"C 2" gives 3 items with an empty second
        ' one, and a trailing comma adds an empty last item.
        intCount = intCount + 1
    End Sub

    ' Skips to the end of a /* */ comment; blnCommentFlag stays True when it goes on past the line.
    Public Sub SkipComment(ByVal strSentence As String, ByRef lngPos As Integer, ByRef blnCommentFlag As Boolean)
        Dim lngEnd As Integer = InStr(lngPos, strSentence, "*/")
        blnCommentFlag = (lngEnd = 0)
        lngPos = IIf(lngEnd = 0, Len(strSentence) + 1, lngEnd + 2)
    End Sub

    Public Function IsURL(ByVal strName As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(strName, "^[A-Za-z][A-Za-z0-9+.-]+://")
    End Function

End Module
End Namespace
