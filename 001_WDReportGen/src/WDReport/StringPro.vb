Option Strict Off
Option Explicit On

' String helpers of the suite's script and command-line parsers, shared by WDReportGen and instdll.
Namespace WDReport
Module StringPro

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

    Public Function strGetWordInCmdLine(ByRef strSentence As String, ByRef lngPos As Integer, ByRef blnQuotation As Boolean) As String
        Dim blnQuote As Boolean
        Dim char1 As String 'Current Char in Sentence
        Dim char2 As String 'Next Char in Sentence
        Dim strWordInCmdLine As String

        strWordInCmdLine = ""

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
                        strWordInCmdLine = strGetWordInCmdLine
                        Exit Do
                    End If
                Case """" 'Quotation Mark
                    If blnQuote = True Then
                        'Check the coming char after quotation marks
                        blnQuote = False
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
                        If blnQuotation = True And strGetWordInCmdLine = "" Then
                            strGetWordInCmdLine = char1
                        End If
                    End If
                Case "\" 'Back Slash
                    If lngPos + 1 <= Len(strSentence) Then
                        If Asc(Mid(strSentence, lngPos + 1, 1)) = 34 Then
                            lngPos = lngPos + 1
                            char1 = CChar("""")
                        End If
                    End If
                    strGetWordInCmdLine = strGetWordInCmdLine & char1
                Case Else
                    strGetWordInCmdLine = strGetWordInCmdLine & char1
            End Select
            lngPos = lngPos + 1
        Loop
        strWordInCmdLine = strGetWordInCmdLine
    End Function

End Module
End Namespace
