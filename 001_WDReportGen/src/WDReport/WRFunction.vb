' Parses function directives from a report template script and runs each one against a database
' and the open Word document. GetFunction feeds lines from a text box or a stream into ParseLine.
' ParseLine is a state machine that reads an "@label = NAME(PARAM=value ...)" header into the
' fields and collects the SQL that follows, up to the next line starting with "@" or the end of
' input. Execute then dispatches on FunctionIndex to run a statement, fill a Word table or form,
' or fill a chart's data; each routine resolves CONNECT to one of wrf's data sources, copies the
' parsed fields onto a report object and streams a data reader into it. The current line, line
' counter, document, connections and log all live on wrf, so GetFunction must complete before
' Execute runs for the same function. Parse and run errors are logged through wrf, not thrown to
' the caller.
Imports System.IO
Imports System.Data.OleDb
Imports Excel = Microsoft.Office.Interop.Excel
Imports Graph = Microsoft.Office.Interop.Graph
Imports Word = Microsoft.Office.Interop.Word
Imports System.Windows.Forms

Namespace WDReport
Partial Public Class WRFunction

    ''' <summary>
    ''' Upper bound on GROUP parameters per function; GroupString and GroupRangeString get this many
    ''' slots while a function is being parsed.
    ''' </summary>
    Private Const MaxGroupsCount As Short = 10
    Private Const MaxItemsOfListCount As Short = 1024

    ''' <summary>
    ''' Which function the header named. The FunctionEqual state maps the uppercased name to one of
    ''' these and Execute dispatches on it; None is set just before an unknown name raises a syntax
    ''' error.
    ''' </summary>
    Friend Enum Functions
        None
        ExecSQL
        DocVariable
        Report
        Chart
    End Enum

    ''' <summary>
    ''' States of the ParseLine state machine; each records the kind of the last token accepted, and
    ''' the next token is judged against it. SQL means the header is closed and every following line
    ''' is SQL text.
    ''' </summary>
    Friend Enum ParsingFlags
        None
        FunctionFlag
        FunctionLabel
        FunctionName
        FunctionEqual
        LeftParenthesis
        RightParenthesis
        ParameterName
        ParameterEqual
        ParameterValue
        ParameterSeparator
        Comment
        SQL
    End Enum

    ''' <summary>
    ''' Text after the "@" that opens a header, used to tag every log line written for this
    ''' function.
    ''' </summary>
    Friend FunctionLabel As String
    Friend FunctionIndex As Functions
    Friend FunctionName As String
    ''' <summary>
    ''' Raw TYPE value, uppercased by the run routines; FIX, VAR, FORM or empty are the values they
    ''' accept, depending on the path.
    ''' </summary>
    Friend ReportType As String
    Friend ReportName As String
    ''' <summary>
    ''' Raw FILLORDER value; ROW and COL are recognized, and what an empty value means depends on
    ''' the chart or report path.
    ''' </summary>
    Friend FillOrder As String
    Friend CellListString As String 'stored in xxx(xx|xx|xx) or xxx style
    ''' <summary>
    ''' Keeps its initial value when neither RANGE nor COPYRANGE appears; the VAR branches test only
    ''' for "N", so with that default the range is copied.
    ''' </summary>
    Friend IsCopyRange As Char 'N=don't copy range; Y=copy range
    Friend RangeString As String
    ''' <summary>
    ''' Number of GROUP parameters seen so far. CheckParameterName increments it, so
    ''' GroupLevelCounter - 1 is always the slot of the most recent GROUP.
    ''' </summary>
    Private GroupLevelCounter As Short

    ''' <summary>
    ''' Slot i holds the full value of the (i+1)th GROUP parameter; GetFunction trims the array to
    ''' GroupLevelCounter entries after parsing.
    ''' </summary>
    Friend GroupString() As String 'stored in xxx(xx|xx|xx) or xxx style
    ''' <summary>
    ''' Parallel to GroupString: a GROUP clears its own slot and a later GROUPRANGE fills the slot
    ''' of the most recent GROUP.
    ''' </summary>
    Friend GroupRangeString() As String
    ''' <summary>
    ''' IMAGE value kept untrimmed, including any comma-separated list.
    ''' </summary>
    Friend ImageListString As String
    ''' <summary>
    ''' Text of RESERVE or RANGECOUNT; the run routines keep only a numeric 2 and fall back to 1 for
    ''' anything else.
    ''' </summary>
    Friend RangeCount As String
    ''' <summary>
    ''' PAGEBREAK value kept untrimmed, including any comma-separated list.
    ''' </summary>
    Friend PageBreak As String

    ''' <summary>
    ''' NODATA value; each run routine maps only the keywords it knows and treats the rest as no
    ''' action.
    ''' </summary>
    Friend NoData As String
    ''' <summary>
    ''' CONNECT value, resolved by GetDataSourceIndex to a data source name, a 1-based position or,
    ''' when empty, the first source.
    ''' </summary>
    Friend DataSource As String
    ''' <summary>
    ''' NAME value kept untrimmed with its comma-separated list.
    ''' </summary>
    Friend NameListString As String
    ''' <summary>
    ''' Body of the function: the text after the closing parenthesis plus each later line, joined
    ''' with CR LF after GetLineOfSQL removes block comments.
    ''' </summary>
    Friend SQL As String
    Private ParsingStatus As ParsingFlags
    Private CommentFlag As Boolean
    ''' <summary>
    ''' Normalized echo of the header as parsed, written to the log. Being non-empty also tells
    ''' ParseLine that an earlier function left state behind.
    ''' </summary>
    Private FunctionString As String
    ''' <summary>
    ''' Set once a function's SQL is complete, either by the next "@" line or by the end of input;
    ''' it ends the GetFunction loop.
    ''' </summary>
    Friend IsReady As Boolean
    Private ParameterName As String
    ''' <summary>
    ''' ParameterValue is the latest token after strTrimQuotation; ParameterFullValue is the
    ''' untrimmed text of the whole value, including the commas between list items.
    ''' </summary>
    Private ParameterValue As String
    Private ParameterFullValue As String


    Sub New()
        Initialize()
    End Sub

    ''' <summary>
    ''' Resets every parsed field and the parser state. The group arrays end up empty here, so
    ''' callers that go on parsing must ReDim them to MaxGroupsCount slots afterwards, as
    ''' GetFunction and ParseLine do.
    ''' </summary>
    Friend Sub Initialize()
        FunctionLabel = ""
        FunctionName = ""
        ReportType = ""
        ReportName = ""
        FillOrder = ""
        CellListString = ""
        RangeString = ""
        IsCopyRange = ""
        GroupLevelCounter = 0
        ReDim GroupString(-1)
        ReDim GroupRangeString(-1)
        ImageListString = ""
        RangeCount = ""
        PageBreak = ""
        NoData = ""
        DataSource = ""
        NameListString = ""
        SQL = ""

        ParsingStatus = ParsingFlags.None
        CommentFlag = False
        FunctionString = ""
        IsReady = False

        ParameterName = ""
        ParameterValue = ""
        ParameterFullValue = ""
    End Sub

    ''' <summary>
    ''' Tells whether a parameter name is valid for the given function; a name outside a function's
    ''' list falls out of the Select and keeps the False set at the start. It also counts GROUP
    ''' names, so it must be called exactly once per parameter name for the group slots to line up.
    ''' </summary>
    Private Function CheckParameterName(ByRef intFunctionIdx As Short, ByRef strParameterName As String) As Boolean
        CheckParameterName = False
        Select Case intFunctionIdx
            Case Functions.ExecSQL
                If strParameterName = "CONNECT" Then
                    Return True
                Else
                    Return False
                End If
            Case Functions.DocVariable
                If strParameterName = "NAME" Or strParameterName = "CONNECT" Then
                    Return True
                Else
                    Return False
                End If
            Case Functions.Report
                Select Case strParameterName
                    Case "TABLE", "TYPE", "FILLORDER", "CELL", "RANGE", "COPYRANGE", "RESERVE", "RANGECOUNT", "GROUPRANGE", "IMAGE", "PAGEBREAK", "NODATA", "CONNECT"
                        Return True
                    Case "GROUP"
                        GroupLevelCounter += 1
                        Return True
                End Select
            Case Functions.Chart
                Select Case strParameterName
                    Case "CHART", "TYPE", "FILLORDER", "CELL", "RANGE", "COPYRANGE", "RESERVE", "RANGECOUNT", "GROUPRANGE", "NODATA", "CONNECT"
                        Return True
                    Case "GROUP"
                        GroupLevelCounter += 1
                        Return True
                End Select
        End Select
    End Function

    Public Function GetLineOfSQL(ByRef strSentence As String, ByRef blnCommentFlag As Boolean) As String
        GetLineOfSQL = ""

        blnCommentFlag = False

        Dim blnInQuote As Boolean
        Dim K As Integer = 1
        Dim strChar As String
        Dim strBuffer As String = ""

        With wrf
            Do While K <= Len(strSentence)
                strChar = Mid(strSentence, K, 1)
                Select Case strChar
                    Case """"
                        blnInQuote = True
                        strBuffer &= strChar
                        K += 1
                        ' When the closing quote is found, K is left on it, and the K += 1 after
                        ' the Select steps past it.
                        Do While K <= Len(strSentence)
                            strChar = Mid(strSentence, K, 1)
                            If Asc(strChar) <> 34 Then
                                strBuffer &= strChar
                                K += 1
                            Else
                                If K + 1 <= Len(strSentence) Then
                                    If Asc(Mid(strSentence, K + 1, 1)) = 34 Then
                                        strBuffer &= strChar & strChar
                                        K += 2
                                    Else
                                        blnInQuote = False
                                        strBuffer &= strChar
                                    End If
                                Else 'End of line
                                    blnInQuote = False
                                    strBuffer &= strChar
                                End If
                            End If
                            If blnInQuote = False Then Exit Do
                        Loop
                    ' Single-quoted literals get the same treatment, with '' as the escape.
                    Case "'"
                        blnInQuote = True
                        strBuffer &= strChar
                        K += 1
                        Do While K <= Len(strSentence)
                            strChar = Mid(strSentence, K, 1)
                            If Asc(strChar) <> 39 Then
                                strBuffer &= strChar
                                K += 1
                            Else
                                If K + 1 <= Len(strSentence) Then
                                    If Asc(Mid(strSentence, K + 1, 1)) = 39 Then
                                        strBuffer &= strChar & strChar
                                        K += 2
                                    Else
                                        blnInQuote = False
                                        strBuffer &= strChar
                                    End If
                                Else 'End of line
                                    blnInQuote = False
                                    strBuffer &= strChar
                                End If
                            End If
                            If blnInQuote = False Then Exit Do
                        Loop
                    Case "/"
                        If Mid(strSentence, K + 1, 1) = "*" And Not Mid(strSentence, K + 2, 1) = "+" Then
                            K += 2
                            While K <= Len(strSentence)
                                strChar = Mid(strSentence, K, 1)
                                If strChar = "*" Then
                                    If Mid(strSentence, K + 1, 1) = "/" Then
                                        K += 2
                                        Continue Do
                                    End If
                                End If
                                K += 1
                            End While
                            blnCommentFlag = True
                        Else
                            strBuffer &= "/"
                        End If
                    Case Else
                        strBuffer &= strChar
                End Select
                K += 1
            Loop
            ' Trailing spaces, tabs and line breaks are trimmed before parameters are replaced.
            GetLineOfSQL = .ReplaceParameters(strBuffer.TrimEnd(" ", vbTab, vbLf, vbCr), wrf.Parameters)
        End With
    End Function

    ''' <summary>
    ''' Consumes wrf.LineBuffer as one line of the script: it advances the header state machine
    ''' token by token, or it appends the line to SQL once the header is closed. A parameter's value
    ''' is committed only when the next token arrives. For example, CELL=A1,B2 CONNECT=2) stores
    ''' CellListString A1 at the comma, A1,B2 when CONNECT is read, and DataSource 2 when ) is read.
    ''' Syntax errors are logged with the partial header and leave the state at None.
    ''' </summary>
    Friend Sub ParseLine()
        Try
            With wrf
                Dim intPosition As Integer
                Dim strTemp As String
                Dim strBuffer As String

                If .LineBuffer.Length = 0 Then Exit Sub
                intPosition = 1

                ' A comment left open by the previous line is skipped first; if it still is not
                ' closed, the whole line belongs to it.
                If CommentFlag Then
                    SkipComment(.LineBuffer, intPosition, CommentFlag)
                    If CommentFlag Then Exit Sub
                Else
                    SkipSpace(.LineBuffer, intPosition)
                    ' A line starting with @ begins a new function. If SQL is being collected, the
                    ' current function is complete, and the line is left in LineBuffer unparsed so
                    ' the next GetFunction call starts from it.
                    If Mid(.LineBuffer, intPosition, 1) = "@" Then
                        If ParsingStatus = ParsingFlags.SQL Then
                            IsReady = True
                            Exit Sub
                        Else
                            ' What a function broken by a parse error had parsed is dropped.
                            If FunctionString <> "" Then
                                Initialize()
                                ReDim GroupString(MaxGroupsCount - 1)
                                ReDim GroupRangeString(MaxGroupsCount - 1)
                            End If
                            ParsingStatus = ParsingFlags.FunctionFlag
                        End If
                    End If
                End If

                ' In SQL state every line is SQL. While SQL is still empty the next piece starts
                ' it without a leading CR LF; for example, REPORT(TABLE=1) with nothing after )
                ' leaves SQL empty, so the next line becomes SQL as it is.
                If ParsingStatus = ParsingFlags.SQL Then
                    If SQL = "" Then
                        SQL = GetLineOfSQL(Mid(.LineBuffer, intPosition, .LineBuffer.Length - intPosition + 1), CommentFlag)
                        Exit Sub
                    Else
                        SQL &= vbCrLf & GetLineOfSQL(Mid(.LineBuffer, intPosition, .LineBuffer.Length - intPosition + 1), CommentFlag)
                        Exit Sub
                    End If
                End If

                While (intPosition <= .LineBuffer.Length)
                    ' strBuffer is the raw token from strGetWordBySymbol and strTemp is that token
                    ' after strTrimQuotation. An empty token means the line is used up.
                    strBuffer = strGetWordBySymbol(.LineBuffer, intPosition, True)
                    strTemp = strTrimQuotation(strBuffer)
                    If strBuffer = "" Then
                        Exit While
                    End If
                    If strTemp = "/*" Then
                        SkipComment(.LineBuffer, intPosition, CommentFlag)
                        If CommentFlag Then
                            Exit While
                        End If
                    Else
                        Select Case ParsingStatus
                            Case ParsingFlags.FunctionFlag
                                ' Only a token starting with @ opens a header; other tokens in
                                ' this state are ignored.
                                If Left(strTemp, 1) = "@" Then
                                    ' FunctionLabel is the token minus its leading @, so @F1 gives
                                    ' F1.
                                    FunctionLabel = Mid(strTemp, 2, Len(strTemp) - 1)
                                    ParsingStatus = ParsingFlags.FunctionLabel
                                End If
                            Case ParsingFlags.FunctionLabel
                                ' The label must be followed by = as a separate token.
                                If Not strTemp = "=" Then
                                    Throw New ApplicationException("Syntax error. Expected ""="" after ""@" & FunctionLabel & """.")
                                Else
                                    ParsingStatus = ParsingFlags.FunctionEqual
                                End If
                            Case ParsingFlags.FunctionEqual
                                ' Function names are matched case-insensitively; the uppercased
                                ' name starts the echo kept in FunctionString.
                                FunctionString &= UCase(strTemp)
                                Select Case UCase(strTemp)
                                    Case "EXECSQL"
                                        FunctionIndex = Functions.ExecSQL
                                    Case "DOCVARIABLE"
                                        FunctionIndex = Functions.DocVariable
                                    Case "REPORT"
                                        FunctionIndex = Functions.Report
                                    Case "CHART"
                                        FunctionIndex = Functions.Chart
                                    Case Else
                                        FunctionIndex = Functions.None
                                        Throw New ApplicationException("Syntax error. Unknown function name """ & strTemp & """.")
                                End Select
                                ParsingStatus = ParsingFlags.FunctionName
                            Case ParsingFlags.FunctionName
                                If strTemp = "(" Then
                                    FunctionString &= strTemp
                                    ParsingStatus = ParsingFlags.LeftParenthesis
                                Else
                                    Throw New ApplicationException("Syntax error. Expected ""("" after a function name.")
                                End If
                            ' An empty parameter list, as in EXECSQL(), closes the header straight
                            ' away.
                            Case ParsingFlags.LeftParenthesis
                                If strTemp = ")" Then
                                    FunctionString &= strTemp
                                    ParsingStatus = ParsingFlags.SQL
                                    ' The rest of the line after ) is the first piece of SQL.
                                    SQL = GetLineOfSQL(Mid(.LineBuffer, intPosition, .LineBuffer.Length - intPosition + 1), CommentFlag)
                                    Exit Sub
                                Else
                                    ParameterName = UCase(strTemp)
                                    FunctionString &= ParameterName
                                    ParsingStatus = ParsingFlags.ParameterName
                                    ' CheckParameterName also counts GROUP here, so the limit test
                                    ' below sees the new total.
                                    If Not CheckParameterName(CType(FunctionIndex, Short), ParameterName) Then
                                        Throw New ApplicationException("Syntax error. Unknown parameter name """ & strTemp & """.")
                                    End If
                                    ' The count is checked after the name is accepted, so an
                                    ' eleventh GROUP raises an error here before any slot is
                                    ' written.
                                    If GroupLevelCounter > MaxGroupsCount Then
                                        Throw New ApplicationException("Too much parameter name ""GROUP"". The number of parameter ""GROUP"" can not be more than " & MaxGroupsCount & ".")
                                    End If
                                End If
                            Case ParsingFlags.ParameterName
                                If Not strTemp = "=" Then
                                    Throw New ApplicationException("Syntax error. Expected ""="" after the parameter name """ & ParameterName & """.")
                                Else
                                    FunctionString &= strTemp
                                    ParsingStatus = ParsingFlags.ParameterEqual
                                End If
                            Case ParsingFlags.ParameterEqual
                                ' The value is held, not stored yet: it is committed in the
                                ' ParameterValue state once the following token shows whether a
                                ' list continues.
                                ParameterValue = strTemp
                                ParameterFullValue = strBuffer
                                FunctionString &= strBuffer
                                ParsingStatus = ParsingFlags.ParameterValue
                            Case ParsingFlags.ParameterValue
                                ' Commits the held value to its field. List-type parameters take
                                ' the untrimmed full value, so their quoting and commas reach the
                                ' report objects intact.
                                Select Case ParameterName
                                    Case "CONNECT"
                                        DataSource = ParameterValue
                                    Case "NAME"
                                        NameListString = ParameterFullValue
                                    Case "TABLE", "CHART"
                                        ReportName = ParameterValue
                                    Case "TYPE"
                                        ReportType = ParameterValue
                                    Case "FILLORDER"
                                        FillOrder = ParameterValue
                                    Case "CELL"
                                        CellListString = ParameterFullValue
                                    Case "RANGE"
                                        ' RANGE and COPYRANGE share RangeString; whichever comes
                                        ' last wins, and IsCopyRange records which one it was.
                                        IsCopyRange = "N"
                                        RangeString = ParameterValue
                                    Case "COPYRANGE"
                                        IsCopyRange = "Y"
                                        RangeString = ParameterValue
                                    Case "RESERVE", "RANGECOUNT"
                                        RangeCount = ParameterValue
                                    Case "GROUP"
                                        ' GroupLevelCounter was already incremented when the GROUP
                                        ' name was checked, so GroupLevelCounter - 1 is this
                                        ' group's slot. Its GROUPRANGE is cleared until one
                                        ' follows.
                                        GroupString(GroupLevelCounter - 1) = ParameterFullValue
                                        GroupRangeString(GroupLevelCounter - 1) = ""
                                    Case "GROUPRANGE"
                                        If GroupLevelCounter = 0 Then
                                            Throw New ApplicationException("Syntax error. Parameter ""GROUPRANGE"" must follow parameter ""GROUP"".")
                                        Else
                                            ' Attaches to the latest GROUP, so GROUPRANGE must
                                            ' come after its GROUP; a second GROUPRANGE overwrites
                                            ' the first.
                                            GroupRangeString(GroupLevelCounter - 1) = ParameterValue
                                        End If
                                    Case "IMAGE"
                                        ImageListString = ParameterFullValue
                                    Case "PAGEBREAK"
                                        PageBreak = ParameterFullValue
                                    Case "NODATA"
                                        NoData = ParameterValue
                                End Select
                                ' A comma continues a list, which only NAME, CELL, GROUP, IMAGE
                                ' and PAGEBREAK allow. For GROUP, the longer list is written back
                                ' into the same slot at the next commit.
                                If strTemp = "," Then
                                    Select Case ParameterName
                                        Case "NAME", "CELL", "GROUP", "IMAGE", "PAGEBREAK"
                                            ParameterFullValue &= strBuffer
                                            FunctionString &= strBuffer
                                            ParsingStatus = ParsingFlags.ParameterSeparator
                                        Case Else
                                            Throw New ApplicationException("Syntax error. Unexpected character "","" for the parameter """ & ParameterName & """.")
                                    End Select
                                Else
                                    ' Any token other than , or ) is read as the next parameter
                                    ' name, because parameters are separated only by spaces.
                                    If strTemp = ")" Then
                                        ParsingStatus = ParsingFlags.SQL
                                        FunctionString &= strTemp
                                        SQL = GetLineOfSQL(Mid(.LineBuffer, intPosition, .LineBuffer.Length - intPosition + 1), CommentFlag)
                                        Exit Sub
                                    Else
                                        ParameterName = UCase(strTemp)
                                        ' Later parameter names are separated by a space in the
                                        ' logged echo.
                                        FunctionString &= " " & ParameterName
                                        ParsingStatus = ParsingFlags.ParameterName
                                        If Not CheckParameterName(CType(FunctionIndex, Short), ParameterName) Then
                                            Throw New ApplicationException("Syntax error. Unknown parameter name """ & strTemp & """.")
                                        End If
                                    End If
                                End If
                            ' Each list item is appended, with its separators, to
                            ' ParameterFullValue. Repeated commas stay in this state; any other
                            ' token returns to ParameterValue, so the following token commits the
                            ' list.
                            Case ParsingFlags.ParameterSeparator
                                ParameterValue = strTemp
                                ParameterFullValue &= strBuffer
                                FunctionString &= strBuffer
                                If Not strTemp = "," Then
                                    ParsingStatus = ParsingFlags.ParameterValue
                                End If
                            ' Outside a function, or after a parse error, the first token ends
                            ' processing of the line, so text between functions is ignored.
                            Case ParsingFlags.None
                                Exit Sub
                            Case Else
                                Throw New ApplicationException("Syntax error. Unexpected """ & strTemp & """.")
                        End Select
                    End If
                End While
            End With
        Catch ex As Exception
            ' Resetting to None drops the broken function: lines are ignored until the next @,
            ' where the non-empty FunctionString triggers a full Initialize.
            ParsingStatus = ParsingFlags.None
            wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
            wrf.WriteErrLog(wrf.LogWriter, "Parse error in [" & FunctionLabel & "].", _
                ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads lines until ParseLine marks one function complete, taking them from txtText in window
    ''' mode or from srText otherwise, and advancing wrf.LineCounter. ParseLine runs before the
    ''' first read, so the @ line left in LineBuffer by the previous call is parsed first. At end of
    ''' input, a function in SQL state is also complete, and wrf.ReadFinished tells the caller that
    ''' no lines remain; a function whose header never closed keeps IsReady False.
    ''' </summary>
    Friend Sub GetFunction(ByRef srText As StreamReader, ByRef txtText As RichTextBox)
        Try
            Initialize()
            ' Initialize empties the group arrays, so they are regrown to their maximum before
            ' parsing.
            ReDim GroupString(MaxGroupsCount - 1)
            ReDim GroupRangeString(MaxGroupsCount - 1)
            Do While Not IsReady
                ParseLine()
                If Not IsReady Then
                    If isInWinMode Then
                        ' LineCounter counts lines already consumed, so it is also the index of
                        ' the next text-box line.
                        If wrf.LineCounter >= txtText.Lines.Count Then
                            wrf.ReadFinished = True
                            If ParsingStatus = ParsingFlags.SQL Then
                                IsReady = True
                            End If
                            Exit Do
                        End If
                        wrf.LineBuffer = txtText.Lines(wrf.LineCounter)
                        wrf.LineCounter += 1
                    Else
                        If srText.EndOfStream Then
                            wrf.ReadFinished = True
                            If ParsingStatus = ParsingFlags.SQL Then
                                IsReady = True
                            End If
                            Exit Do
                        End If
                        ' Stream lines are trimmed; text-box lines are not, and ParseLine skips
                        ' leading blanks itself.
                        wrf.LineBuffer = srText.ReadLine.Trim
                        wrf.LineCounter += 1
                    End If
                End If
            Loop
            ' Strips the trailing blank text left by the last SQL lines.
            SQL = SQL.TrimEnd(" ", vbTab, vbLf, vbCr)
            ' Cuts the group arrays to the groups actually seen; with none, GroupLevelCounter - 1
            ' is -1 and both arrays become empty.
            ReDim Preserve GroupString(GroupLevelCounter - 1)
            ReDim Preserve GroupRangeString(GroupLevelCounter - 1)
        Catch ex As Exception
            wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
            wrf.WriteErrLog(wrf.LogWriter, "Parse error in [" & FunctionLabel & "].", _
                ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a CONNECT value to an index into wrf.DataSources. An empty value means the first
    ''' source, a name match is tried next, and then a number is tried as a 1-based position;
    ''' anything else gives -1. Example with sources named A and B: "B" gives 1, "2" gives 1, and
    ''' "3" gives -1.
    ''' </summary>
    Private Function GetDataSourceIndex(ByVal strTarget As String) As Short
        Dim idx As Short

        If strTarget = "" Then
            GetDataSourceIndex = 0
        Else
            For idx = 0 To wrf.DataSources.Count - 1
                If wrf.DataSources(idx).Name = strTarget Then
                    GetDataSourceIndex = idx
                    Exit Function
                End If
            Next
            ' After a full loop idx equals the count, so this holds whenever no name matched; a
            ' name match therefore wins over a position.
            If idx >= wrf.DataSources.Count Then
                Dim indexNo As Short
                If IsNumeric(strTarget) Then
                    indexNo = CShort(strTarget) - 1
                    If indexNo >= 0 And indexNo <= wrf.DataSources.Count - 1 Then
                        GetDataSourceIndex = indexNo
                        Exit Function
                    End If
                End If
            End If
            GetDataSourceIndex = -1
        End If
    End Function

    ''' <summary>
    ''' Looks a worksheet up by name and, failing that, by numeric position. Lookup errors are
    ''' swallowed, and Nothing means neither lookup worked.
    ''' </summary>
    Private Function GetWorksheet(ByVal strSheet As String) As Word.Table
        GetWorksheet = Nothing
        Try
            GetWorksheet = wrf.Document.Worksheets(strSheet)
        Catch ex As Exception
        End Try
        Try
            If GetWorksheet Is Nothing And IsNumeric(strSheet) Then
                GetWorksheet = wrf.Document.Worksheets(CShort(strSheet))
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL as a non-query on the resolved connection and returns True only when it
    ''' executes without error. A missing or unconnected data source is logged and returns False.
    ''' </summary>
    Private Function ExecuteSQL() As Boolean
        ExecuteSQL = False

        Try
            Dim intConnIndex As Short = GetDataSourceIndex(DataSource)
            If intConnIndex < 0 Then
                wrf.WriteErrLog(wrf.LogWriter, _
                        "Connection error in [" & FunctionLabel & _
                        "]. Can not find data source """ & DataSource & """.", "")
            ElseIf Not wrf.DSConnected(intConnIndex) Then
                wrf.WriteErrLog(wrf.LogWriter, _
                        "Connection error in [" & FunctionLabel & _
                        "]. Can not connect to the data source """ & DataSource & """.", "")
            Else
                ' The SQL is logged before it runs, so a failing statement appears in the log just
                ' above its error.
                wrf.WriteLog(wrf.LogWriter, SQL, False)
                Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                    cmd.CommandText = SQL
                    ' A timeout of 0 lets long statements run with no time limit.
                    cmd.CommandTimeout = 0
                    cmd.ExecuteNonQuery()
                End Using
                Return True
            End If
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute EXECSQL function.", _
               ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills a Word table from the query: it finds the table, copies the parsed options onto a
    ''' TableReport, opens a reader on the SQL and lets Run consume it. Returns True only when Run
    ''' finishes without an exception; a missing table, an unknown FILLORDER or a connection problem
    ''' is logged and returns False.
    ''' </summary>
    Private Function ExecuteTableReport() As Boolean
        ExecuteTableReport = False

        Dim intConnIndex As Short = GetDataSourceIndex(DataSource)

        If intConnIndex < 0 Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not find data source """ & DataSource & """.", "")
        ElseIf Not wrf.DSConnected(intConnIndex) Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not connect to the data source """ & DataSource & """.", "")
        Else
            With New TableReport
                Try
                    ' ReportName is tried as a bookmark first and then as a table index.
                    .Table = GetTableByBookmark(wrf.Document, ReportName)

                    If .Table Is Nothing Then
                        .Table = GetTableByIndex(wrf.Document, ReportName)

                        If .Table Is Nothing Then
                            wrf.WriteErrLog(wrf.LogWriter, "Syntax error. The table " & ReportName & _
                                " does not exist.", "")
                            Exit Function
                        End If
                    End If

                    Select Case ReportType.ToUpper
                        ' A FIX table never copies its range, whatever RANGE or COPYRANGE said.
                        ' Every other TYPE that reaches here, VAR or empty, copies unless RANGE
                        ' was used.
                        Case "FIX"
                            .ReportType = Report.ReportType.FixTable
                            .IsCopyRange = False
                        Case Else
                            .ReportType = Report.ReportType.VarTable
                            If IsCopyRange = "N" Then
                                .IsCopyRange = False
                            Else
                                .IsCopyRange = True
                            End If
                    End Select

                    Select Case FillOrder.ToUpper
                        Case "ROW", ""
                            .FillOrder = FillDirection.ByRow
                        Case "COL"
                            .FillOrder = FillDirection.ByColumn
                        Case Else
                            wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & FillOrder & _
                                """ for the parameter ""FILLORDER"".", "")
                            Exit Function
                    End Select

                    .CellListString = CellListString

                    .RangeString = RangeString

                    .GroupString = GroupString

                    .GroupRangeString = GroupRangeString

                    .ImageListString = ImageListString

                    .PageBreakString = PageBreak

                    ' Only 2 survives. A non-numeric value keeps the TableReport default, and any
                    ' result other than 2, such as 3 or 0, becomes 1.
                    If IsNumeric(RangeCount) Then
                        .RangeCount = CShort(RangeCount)
                    End If
                    If Not .RangeCount = 2 Then
                        .RangeCount = 1
                    End If

                    ' Unrecognized or empty NODATA values leave the document as it is when the
                    ' query returns no rows.
                    Select Case NoData.ToUpper
                        Case "DELRANGE"
                            .NoDataAction = ReportBase.NoDataActions.DeleteRange
                        Case "DELTABLE"
                            .NoDataAction = ReportBase.NoDataActions.DeleteTable
                        Case Else
                            .NoDataAction = ReportBase.NoDataActions.DoNothing
                    End Select

                    wrf.WriteLog(wrf.LogWriter, SQL, False)
                    ' The command lives only for this block, and the reader is closed here once
                    ' Run returns.
                    Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                        cmd.CommandText = SQL
                        cmd.CommandTimeout = 0
                        .DataReader = cmd.ExecuteReader
                        .Run()
                        If Not (.DataReader Is Nothing) Then
                            If Not .DataReader.IsClosed Then
                                .DataReader.Close()
                            End If
                        End If
                    End Using
                    ExecuteTableReport = True
                Catch ex As Exception
                    wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Table Report function.", _
                        ex.Message)
                Finally
                    ' Drops the reference to the Word table whether or not the report succeeded,
                    ' and closes a reader that a failed run left open.
                    .Table = Nothing
                    If Not (.DataReader Is Nothing) Then .DataReader.Close()

                End Try
            End With
        End If
    End Function

    ''' <summary>
    ''' Follows the flow of ExecuteTableReport without a table lookup. A form report always copies
    ''' its range, passes neither FILLORDER nor RANGECOUNT, and accepts only DELRANGE for NODATA.
    ''' The result stays False unless Run completes without an exception.
    ''' </summary>
    Private Function ExecuteFormReport() As Boolean

        Dim intConnIndex As Short = GetDataSourceIndex(DataSource)

        If intConnIndex < 0 Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not find data source """ & DataSource & """.", "")
        ElseIf Not wrf.DSConnected(intConnIndex) Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not connect to the data source """ & DataSource & """.", "")
        Else
            With New FormReport
                Try
                    .ReportType = Report.ReportType.Form
                    .IsCopyRange = True

                    .CellListString = CellListString

                    .RangeString = RangeString

                    .GroupString = GroupString

                    .GroupRangeString = GroupRangeString

                    .ImageListString = ImageListString

                    .PageBreakString = PageBreak

                    Select Case NoData.ToUpper
                        Case "DELRANGE"
                            .NoDataAction = ReportBase.NoDataActions.DeleteRange
                        Case Else
                            .NoDataAction = ReportBase.NoDataActions.DoNothing
                    End Select

                    wrf.WriteLog(wrf.LogWriter, SQL, False)
                    Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                        cmd.CommandText = SQL
                        cmd.CommandTimeout = 0
                        .DataReader = cmd.ExecuteReader
                        .Run()
                        If Not (.DataReader Is Nothing) Then
                            If Not .DataReader.IsClosed Then
                                .DataReader.Close()
                            End If
                        End If
                    End Using
                    ExecuteFormReport = True
                Catch ex As Exception
                    wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Form Report function.", _
                        ex.Message)
                Finally
                    If Not (.DataReader Is Nothing) Then .DataReader.Close()
                End Try
            End With
        End If
    End Function

    ''' <summary>
    ''' Routes a REPORT function by TYPE, case-insensitively: FIX, VAR or empty go to the table
    ''' path, FORM goes to the form path, and anything else is logged and returns False.
    ''' </summary>
    Friend Function ExecuteReport() As Boolean
        ExecuteReport = False

        Select Case ReportType.ToUpper
            Case "FIX", "VAR", ""
                ExecuteReport = ExecuteTableReport()
            Case "FORM"
                ExecuteReport = ExecuteFormReport()
            Case Else
                wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & ReportType & _
                                                """ for the parameter ""TYPE"".", "")
        End Select
    End Function

    ''' <summary>
    ''' Fills the data sheet behind a Word chart from the query and refreshes the chart. ChartData
    ''' is activated to open its workbook in Excel, the first worksheet receives the rows through
    ''' ExcelChart.Run, and Finally quits that Excel instance on every path once the workbook was
    ''' reached.
    ''' </summary>
    Private Function ExecuteExcelChart() As Boolean
        Dim wdChart As Word.Chart = Nothing
        Dim xlChart As ExcelChart
        Dim xlWorkbook As Excel.Workbook = Nothing
        Dim intConnIndex As Short

        ExecuteExcelChart = False

        intConnIndex = GetDataSourceIndex(DataSource)
        If intConnIndex < 0 Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not find data source """ & DataSource & """.", "")
        ElseIf Not wrf.DSConnected(intConnIndex) Then
            wrf.WriteErrLog(wrf.LogWriter, _
                            "Connection error in [" & FunctionLabel & _
                            "]. Can not connect to the data source """ & DataSource & """.", "")
        Else
            xlChart = New ExcelChart
            Try
                xlChart.Initialize()

                wdChart = GetChartByBookmark(wrf.Document, ReportName)
                If wdChart Is Nothing Then
                    wdChart = GetChartByIndex(wrf.Document, ReportName)
                    If wdChart Is Nothing Then
                        wrf.WriteErrLog(wrf.LogWriter, "Syntax error. The chart """ & ReportName & """ does not exist.", "")
                        Exit Function
                    End If
                End If

                Select Case ReportType.ToUpper
                    ' For charts, FIX copies the range only with COPYRANGE, while VAR and empty
                    ' copy unless RANGE was used; any other TYPE value stops here.
                    Case "FIX"
                        xlChart.ReportType = Report.ReportType.FixTable
                        If IsCopyRange = "Y" Then
                            xlChart.IsCopyRange = True
                        Else
                            xlChart.IsCopyRange = False
                        End If
                    Case "VAR", ""
                        xlChart.ReportType = Report.ReportType.VarTable
                        If IsCopyRange = "N" Then
                            xlChart.IsCopyRange = False
                        Else
                            xlChart.IsCopyRange = True
                        End If
                    Case Else
                        wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & ReportType & _
                                                        """ for the parameter ""TYPE"".", "")
                        Exit Function
                End Select

                Select Case FillOrder.ToUpper
                    Case "ROW", ""
                        xlChart.FillOrder = FillDirection.ByRow
                    Case "COL"
                        xlChart.FillOrder = FillDirection.ByColumn
                    Case Else
                        wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & FillOrder & _
                            """ for the parameter ""FILLORDER"".", "")
                        Exit Function
                End Select

                xlChart.CellListString = CellListString

                xlChart.RangeString = RangeString

                xlChart.GroupString = GroupString

                xlChart.GroupRangeString = GroupRangeString

                If IsNumeric(RangeCount) Then
                    xlChart.RangeCount = CShort(RangeCount)
                End If
                If Not xlChart.RangeCount = 2 Then
                    xlChart.RangeCount = 1
                End If

                Select Case NoData.ToUpper
                    Case "DELRANGE"
                        xlChart.NoDataAction = ReportBase.NoDataActions.DeleteRange
                    ' DELSHEET maps to the same action that a table report uses for DELTABLE.
                    Case "DELSHEET"
                        xlChart.NoDataAction = ReportBase.NoDataActions.DeleteTable
                    Case Else
                        xlChart.NoDataAction = ReportBase.NoDataActions.DoNothing
                End Select

                If wdChart.ChartData Is Nothing Then
                    wrf.WriteErrLog(wrf.LogWriter, "Unable to find the Chart.ChartData.", "")
                    Exit Function
                End If

                With wdChart.ChartData
                    ' Activate opens the embedded workbook; its Workbook is read only after that.
                    .Activate()
                    xlWorkbook = .Workbook
                End With
                If xlWorkbook Is Nothing Then
                    wrf.WriteErrLog(wrf.LogWriter, "Unable to find the workbook of the chart.", "")
                    Exit Function
                End If

                With xlWorkbook.Application
                    ' Excel is kept hidden while the data sheet is rewritten.
                    .Visible = False
                    xlChart.Worksheet = CType(xlWorkbook.Worksheets(1), Excel.Worksheet)
                    If xlChart.Worksheet Is Nothing Then
                        wrf.WriteErrLog(wrf.LogWriter, "Unable to find the source data worksheet of the chart.", "")
                        Exit Function
                    End If

                    wrf.WriteLog(wrf.LogWriter, SQL, False)
                    Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                        cmd.CommandText = SQL
                        cmd.CommandTimeout = 0
                        xlChart.DataReader = cmd.ExecuteReader
                        ' A failure inside Run is logged but does not stop the chart refresh, and
                        ' the function still returns True.
                        Try
                            xlChart.Run()
                        Catch ex As Exception
                            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Excel Chart function.", _
                                ex.Message)
                        End Try
                        wdChart.Refresh()
                        If Not (xlChart.DataReader Is Nothing) Then
                            If Not xlChart.DataReader.IsClosed Then
                                xlChart.DataReader.Close()
                            End If
                        End If
                    End Using
                End With
                ExecuteExcelChart = True
            Catch ex As Exception
                wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Excel Chart function.", _
                    ex.Message)
            Finally
                ' Quits the Excel that Activate started and releases the Word, worksheet and
                ' workbook references on every path.
                If Not (xlWorkbook Is Nothing) Then xlWorkbook.Application.Quit()
                wdChart = Nothing
                xlChart.Worksheet = Nothing
                xlWorkbook = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Fills an embedded Excel workbook whose first chart sheet holds the chart. The data goes to
    ''' the sheet named by GetDataSheetNameForChart, or else to the first worksheet. Options are
    ''' mapped as in ExecuteExcelChart, and Run streams the reader into the sheet before the chart
    ''' sheet is refreshed.
    ''' </summary>
    Private Function ExecuteExcel11Chart(ByRef xlWorkbook As Excel.Workbook) As Boolean
        Dim xlChartSheet As Excel.Chart
        Dim strSheetName As String
        Dim xlChart As ExcelChart

        ExecuteExcel11Chart = False
        xlChartSheet = Nothing

        xlChart = New ExcelChart
        Try
            xlChart.Initialize()

            Dim intConnIndex As Short = GetDataSourceIndex(DataSource)
            If intConnIndex < 0 Then
                wrf.WriteErrLog(wrf.LogWriter, _
                                "Connection error in [" & FunctionLabel & _
                                "]. Can not find data source """ & DataSource & """.", "")
                Exit Function
            End If
            If Not wrf.DSConnected(intConnIndex) Then
                wrf.WriteErrLog(wrf.LogWriter, _
                                "Connection error in [" & FunctionLabel & _
                                "]. Can not connect to the data source """ & DataSource & """.", "")
                Exit Function
            End If

            If xlWorkbook Is Nothing Then
                wrf.WriteErrLog(wrf.LogWriter, "The Excel.Workbook object is not set.", "")
                Exit Function
            End If
            ' Charts(1) is the workbook's first chart sheet; a workbook without one makes this
            ' throw into the outer Catch.
            xlChartSheet = CType(xlWorkbook.Charts(1), Excel.Chart)
            If xlChartSheet Is Nothing Then
                wrf.WriteErrLog(wrf.LogWriter, "Unable to find the Excel chart.", "")
                Exit Function
            End If

            ' An empty name falls back to the first worksheet; a name that matches no sheet makes
            ' Worksheets throw, and the outer Catch logs it.
            strSheetName = GetDataSheetNameForChart(xlChartSheet)
            If Not strSheetName = "" Then
                xlChart.Worksheet = CType(xlWorkbook.Worksheets(strSheetName), Excel.Worksheet)
            End If
            If xlChart.Worksheet Is Nothing Then
                xlChart.Worksheet = CType(xlWorkbook.Worksheets(1), Excel.Worksheet)
            End If
            If xlChart.Worksheet Is Nothing Then
                wrf.WriteErrLog(wrf.LogWriter, "Unable to find the source data worksheet.", "")
                Exit Function
            End If

            Select Case ReportType.ToUpper
                Case "FIX"
                    xlChart.ReportType = Report.ReportType.FixTable
                    If IsCopyRange = "Y" Then
                        xlChart.IsCopyRange = True
                    Else
                        xlChart.IsCopyRange = False
                    End If
                Case "VAR", ""
                    xlChart.ReportType = Report.ReportType.VarTable
                    If IsCopyRange = "N" Then
                        xlChart.IsCopyRange = False
                    Else
                        xlChart.IsCopyRange = True
                    End If
                Case Else
                    wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & ReportType & _
                                                    """ for the parameter ""TYPE"".", "")
                    Exit Function
            End Select

            Select Case FillOrder.ToUpper
                Case "ROW", ""
                    xlChart.FillOrder = FillDirection.ByRow
                Case "COL"
                    xlChart.FillOrder = FillDirection.ByColumn
                Case Else
                    wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & FillOrder & _
                        """ for the parameter ""FILLORDER"".", "")
                    Exit Function
            End Select

            xlChart.CellListString = CellListString

            xlChart.RangeString = RangeString

            xlChart.GroupString = GroupString

            xlChart.GroupRangeString = GroupRangeString

            If IsNumeric(RangeCount) Then
                xlChart.RangeCount = CShort(RangeCount)
            End If
            If Not xlChart.RangeCount = 2 Then
                xlChart.RangeCount = 1
            End If

            Select Case NoData.ToUpper
                Case "DELRANGE"
                    xlChart.NoDataAction = ReportBase.NoDataActions.DeleteRange
                Case "DELSHEET"
                    xlChart.NoDataAction = ReportBase.NoDataActions.DeleteTable
                Case Else
                    xlChart.NoDataAction = ReportBase.NoDataActions.DoNothing
            End Select

            wrf.WriteLog(wrf.LogWriter, SQL, False)
            Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                cmd.CommandText = SQL
                cmd.CommandTimeout = 0
                xlChart.DataReader = cmd.ExecuteReader
                ' Screen updating on wrf.Application is turned on only while Run and Refresh
                ' execute, and is switched off again afterwards.
                wrf.Application.ScreenUpdating = True
                With xlChartSheet.Application
                    ' As in ExecuteExcelChart, a Run failure is logged and the refresh still
                    ' happens.
                    Try
                        xlChart.Run()
                    Catch ex As Exception
                        wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Excel Chart function.", _
                            ex.Message)
                    End Try
                    xlChartSheet.Refresh()
                End With
                wrf.Application.ScreenUpdating = False
                If Not (xlChart.DataReader Is Nothing) Then
                    If Not xlChart.DataReader.IsClosed Then
                        xlChart.DataReader.Close()
                    End If
                End If
            End Using
            ExecuteExcel11Chart = True
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Excel Chart function.", _
                ex.Message)
        Finally
            xlChartSheet = Nothing
            xlChart.Worksheet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills the datasheet of a Microsoft Graph chart through GraphChart and refreshes the chart.
    ''' Its defaults differ from the other chart paths: an empty TYPE means FIX, an empty FILLORDER
    ''' means column order, and NODATA accepts only DELRANGE.
    ''' </summary>
    Private Function ExecuteMSGraphChart(ByRef grpChart As Graph.Chart) As Boolean
        Dim grpChartCtrl As GraphChart
        Dim intConnIndex As Short

        ExecuteMSGraphChart = False

        grpChartCtrl = New GraphChart
        Try
            grpChartCtrl.Initialize()

            intConnIndex = GetDataSourceIndex(DataSource)
            If intConnIndex < 0 Then
                wrf.WriteErrLog(wrf.LogWriter, _
                                "Connection error in [" & FunctionLabel & _
                                "]. Can not find data source """ & DataSource & """.", "")
                Exit Function
            End If
            If Not wrf.DSConnected(intConnIndex) Then
                wrf.WriteErrLog(wrf.LogWriter, _
                                "Connection error in [" & FunctionLabel & _
                                "]. Can not connect to the data source """ & DataSource & """.", "")
                Exit Function
            End If

            If grpChart Is Nothing Then
                wrf.WriteErrLog(wrf.LogWriter, "The Graph.Chart object is not set.", "")
                Exit Function
            End If
            With grpChart.Application
                ' The datasheet is taken from the Graph application behind the chart and is
                ' released in Finally.
                grpChartCtrl.Datasheet = .DataSheet

                Select Case ReportType.ToUpper
                    Case "FIX", ""
                        grpChartCtrl.ReportType = Report.ReportType.FixTable
                        If IsCopyRange = "Y" Then
                            grpChartCtrl.IsCopyRange = True
                        Else
                            grpChartCtrl.IsCopyRange = False
                        End If
                    Case "VAR"
                        grpChartCtrl.ReportType = Report.ReportType.VarTable
                        If IsCopyRange = "N" Then
                            grpChartCtrl.IsCopyRange = False
                        Else
                            grpChartCtrl.IsCopyRange = True
                        End If
                    Case Else
                        wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & ReportType & _
                            """ for the parameter ""TYPE"".", "")
                        Exit Function
                End Select

                Select Case FillOrder.ToUpper
                    Case "ROW"
                        grpChartCtrl.FillOrder = FillDirection.ByRow
                    Case "COL", ""
                        grpChartCtrl.FillOrder = FillDirection.ByColumn
                    Case Else
                        wrf.WriteErrLog(wrf.LogWriter, "Syntax error. Unknown value """ & FillOrder & _
                            """ for the parameter ""FILLORDER"".", "")
                        Exit Function
                End Select

                grpChartCtrl.CellListString = CellListString

                grpChartCtrl.RangeString = RangeString

                grpChartCtrl.GroupString = GroupString

                grpChartCtrl.GroupRangeString = GroupRangeString

                If IsNumeric(RangeCount) Then
                    grpChartCtrl.RangeCount = CShort(RangeCount)
                End If
                If Not grpChartCtrl.RangeCount = 2 Then
                    grpChartCtrl.RangeCount = 1
                End If

                Select Case NoData.ToUpper
                    Case "DELRANGE"
                        grpChartCtrl.NoDataAction = ReportBase.NoDataActions.DeleteRange
                    Case Else
                        grpChartCtrl.NoDataAction = ReportBase.NoDataActions.DoNothing
                End Select

                wrf.WriteLog(wrf.LogWriter, SQL, False)
                Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                    cmd.CommandText = SQL
                    cmd.CommandTimeout = 0
                    grpChartCtrl.DataReader = cmd.ExecuteReader
                    Try
                        grpChartCtrl.Run()
                    Catch ex As Exception
                        wrf.WriteErrLog(wrf.LogWriter, "Failed to execute MSGraph Chart function.", _
                            ex.Message)
                    End Try
                    ' Update on the Graph application runs before the chart's own Refresh, after
                    ' Run has filled the datasheet.
                    .Update()
                    grpChart.Refresh()
                    If Not (grpChartCtrl.DataReader Is Nothing) Then
                        If Not grpChartCtrl.DataReader.IsClosed Then
                            grpChartCtrl.DataReader.Close()
                        End If
                    End If
                End Using
            End With
            ExecuteMSGraphChart = True
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute MSGraph Chart function.", _
                ex.Message)
        Finally
            grpChartCtrl.Datasheet = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Finds a chart's OLE object by bookmark, then by index, activates it and chooses the handler
    ''' by ProgID. A ProgID starting with MSGraph.Chart goes to the Graph path; anything else is
    ''' cast to an Excel workbook.
    ''' </summary>
    Friend Function ExecuteChart() As Boolean
        Dim wdWrkBook As Word.OLEFormat = Nothing

        ExecuteChart = False

        Try
            wdWrkBook = GetChartByBookmark(wrf.Document, ReportName)
            If wdWrkBook Is Nothing Then
                wdWrkBook = GetChartByIndex(wrf.Document, ReportName)
                If wdWrkBook Is Nothing Then
                    wrf.WriteErrLog(wrf.LogWriter, "Syntax error. The chart """ & ReportName & """ does not exist.", "")
                    Exit Function
                End If
            End If
            ' 13 is the length of MSGraph.Chart, so ProgIDs that carry a version suffix also
            ' match.
            If Left(wdWrkBook.ProgID, 13) = "MSGraph.Chart" Then
                wdWrkBook.Activate()
                ExecuteChart = ExecuteMSGraphChart(CType(wdWrkBook.Object, Graph.Chart))
            Else
                wdWrkBook.Activate()
                ExecuteChart = ExecuteExcel11Chart(CType(wdWrkBook.Object, Excel.Workbook))
            End If
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute Chart function.", _
                ex.Message)
        Finally
            wdWrkBook = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Logs the function header, updates the run window's counters in window mode, and dispatches
    ''' on FunctionIndex; CHART functions go to the Word chart path, ExecuteExcelChart. Every
    ''' outcome is logged as Success or Failure, except the early exit below.
    ''' </summary>
    Friend Sub Execute()
        Try
            Dim subRetOK As Boolean = False
            wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    " & FunctionString, True)
            ' SQLsCount counts every function reaching Execute, including ones that are then
            ' skipped.
            wrf.SQLsCount += 1
            If isInWinMode Then
                ' The #,### format shows the count with thousands separators.
                frmRun.lblSQLsCount.Text = wrf.SQLsCount.ToString("#,###")
                frmRun.lblFunctionNo.Text = FunctionLabel
                frmRun.lblRecordCnt.Text = 0
            End If
            ' From the eleventh function on, only a limit message is logged and nothing runs; Exit
            ' Try also skips the Success/Failure line.
            If wrf.SQLsCount > 10 Then
                wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    The sql statement is not executed for the limit of " & 10 & " SQL statements. Please purchase a standard edition or professional edition.", True)
                Exit Try
            End If
            Select Case FunctionIndex
                Case Functions.ExecSQL
                    ' When isExpired is set, nothing runs and subRetOK stays False, so the
                    ' function is logged as a failure.
                    If Not isExpired Then
                        subRetOK = ExecuteSQL()
                    End If
                Case Functions.DocVariable
                    If Not isExpired Then
                        subRetOK = ExecuteDocVariable()
                    End If
                Case Functions.Report
                    If Not isExpired Then
                        subRetOK = ExecuteReport()
                    End If
                Case Functions.Chart
                    If Not isExpired Then
                        subRetOK = ExecuteExcelChart()
                    End If
            End Select
            If subRetOK Then
                wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    Success.", True)
            Else
                wrf.WriteLog(wrf.LogWriter, "[" & FunctionLabel & "]    Failure.", True)
            End If
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to excute function.", ex.Message)
        End Try
    End Sub
End Class
End Namespace
