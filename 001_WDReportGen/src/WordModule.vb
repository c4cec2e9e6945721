Option Explicit On

Module WordModule
    '--assign the table to table.               .
    'Parameters:
    '   wdDocument - the document object.
    '   strIndex - the table index string:
    '       Table1-Table2-Table3
    '       Table1-Table2
    '       Table1
    'Returns:
    '   the Table
    '-----------------------------------------------------------------
    Friend Function GetTableByIndex(ByRef wdDocument As Microsoft.Office.Interop.Word.Document, ByVal strIndex As String) As Microsoft.Office.Interop.Word.Table
        Dim aIndex() As String
        Dim intTable1Index As Short
        Dim intTable2Index As Short
        Dim intTable3Index As Short
        Dim wdTable1 As Microsoft.Office.Interop.Word.Table
        Dim wdTable2 As Microsoft.Office.Interop.Word.Table


        Try
            intTable1Index = -1
            intTable2Index = -1
            intTable3Index = -1
            'parse index
            aIndex = Split(strIndex, "-")
            ' Up to three levels are allowed: "1-2-3" splits into three parts (UBound 2), and a
            ' fourth part returns Nothing. An empty string gives one empty part, which fails
            ' IsNumeric.
            If UBound(aIndex) >= 3 Then
                Return Nothing
            End If
            If UBound(aIndex) >= 0 Then 'first index
                aIndex(0) = Trim(aIndex(0))
                If IsNumeric(aIndex(0)) Then
                    ' IsNumeric accepts values such as "1.5", which CShort rounds to 2. Values
                    ' beyond the Short range throw and are caught as Nothing.
                    intTable1Index = CShort(aIndex(0))
                    If intTable1Index <= 0 Or intTable1Index > wdDocument.Tables.Count Then
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If

                If UBound(aIndex) >= 1 Then 'second index
                    aIndex(1) = Trim(aIndex(1))
                    If IsNumeric(aIndex(1)) Then
                        intTable2Index = CShort(aIndex(1))
                        ' Nested levels are reached through Table.Tables, so "2-1" is the first
                        ' table inside the second top-level table. Each level is checked against
                        ' its own parent's count.
                        wdTable1 = wdDocument.Tables(intTable1Index)
                        If intTable2Index <= 0 Or intTable2Index > wdTable1.Tables.Count Then
                            wdTable1 = Nothing
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If

                    If UBound(aIndex) >= 2 Then 'third index
                        aIndex(2) = Trim(aIndex(2))
                        If IsNumeric(aIndex(2)) Then
                            intTable3Index = CShort(aIndex(2))
                            wdTable2 = wdTable1.Tables(intTable2Index)
                            If intTable3Index <= 0 Or intTable3Index > wdTable2.Tables.Count Then
                                wdTable1 = Nothing
                                wdTable2 = Nothing
                                Return Nothing
                            Else
                                GetTableByIndex = wdTable2.Tables(intTable3Index)
                                wdTable1 = Nothing
                                wdTable2 = Nothing
                                Return GetTableByIndex
                            End If
                        Else
                            Return Nothing
                        End If
                    Else
                        GetTableByIndex = wdTable1.Tables(intTable2Index)
                        wdTable1 = Nothing
                        Return GetTableByIndex
                    End If
                Else
                    Return wdDocument.Tables(intTable1Index)
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing

        End Try

    End Function

    '--assign the chart object to chart.
    'Parameters:
    '   wdDocument - the document object.
    '   strIndex - the chart index string
    'Returns:
    '   the chart object
    '-----------------------------------------------------------------
    Friend Function GetChartByIndex(ByRef wdDocument As Microsoft.Office.Interop.Word.Document,
                                    ByVal strIndex As String) As Microsoft.Office.Interop.Word.Chart
        Dim intIndex As Short
        Dim intInlineCount As Short
        Dim intIndex2 As Short
        Dim wdInlineShape As Microsoft.Office.Interop.Word.InlineShape

        Try

            If IsNumeric(strIndex) Then
                intIndex = CShort(strIndex)
            End If
            ' A non-numeric index leaves intIndex at 0, so it returns Nothing like zero or
            ' negative values.
            If intIndex <= 0 Then
                Return Nothing 'return nothing
            End If


            'get chart
            intInlineCount = 0
            ' Only inline shapes are searched, and the index counts just those holding a chart.
            ' "2" is the second such shape, whatever other inline shapes lie between.
            For intIndex2 = 1 To wdDocument.InlineShapes.Count
                wdInlineShape = wdDocument.InlineShapes(intIndex2)
                If wdInlineShape.HasChart Then
                    intInlineCount = intInlineCount + 1
                    If intInlineCount >= intIndex Then
                        Return wdInlineShape.Chart
                    End If
                End If
                wdInlineShape = Nothing
            Next intIndex2

            'Not found, return nothing
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '--Get the datasheet name refered by the chart.
    'Parameters:
    '   xlChart - the chart object
    'Returns:
    '   the datasheet name
    'Notes:
    '   the formula:
    '       =SERIES(Sheet1!$G$30,,Sheet1!$H$30:$H$32,5)
    '-----------------------------------------------------------------
    Friend Function GetDataSheetNameForChart(ByRef xlChart As Microsoft.Office.Interop.Excel.Chart) As String
        Dim intLeftBraceIndex As Short
        Dim intCommaIndex1 As Short
        Dim intLeftParenIndex As Short
        Dim intSeriesEndIndex As Short
        Dim intCommaIndex2 As Short
        Dim intRightParenIndex As Short
        Dim intSeriesBeginIndex As Short
        Dim strSeriesFormula As String
        Dim strDataSheetName As String

        Try
            If xlChart.SeriesCollection().Count = 0 Then
                Return ""
            End If
            strSeriesFormula = xlChart.SeriesCollection(1).Formula
            'get the first parameter x_name
            intLeftParenIndex = InStr(1, strSeriesFormula, "(")
            ' The first comma is taken as the end of the first argument.
            intCommaIndex1 = InStr(1, strSeriesFormula, ",")
            ' The second argument is skipped whatever its form: a parenthesised group up to its
            ' ")", a literal array up to its "}", or a plain reference up to the next comma.
            ' intSeriesBeginIndex ends on the character just before the third argument.
            If Mid(strSeriesFormula, intCommaIndex1 + 1, 1) = "(" Then
                intLeftParenIndex = intCommaIndex1 + 2
                intRightParenIndex = InStr(intLeftParenIndex, strSeriesFormula, ")")
                intSeriesBeginIndex = intRightParenIndex + 1
            ElseIf Mid(strSeriesFormula, intCommaIndex1 + 1, 1) = "{" Then
                intLeftBraceIndex = intCommaIndex1 + 1
                intSeriesEndIndex = InStr(intLeftBraceIndex, strSeriesFormula, "}")
                intSeriesBeginIndex = intSeriesEndIndex + 1
            Else
                intCommaIndex2 = InStr(intCommaIndex1 + 1, strSeriesFormula, ",")
                intSeriesBeginIndex = intCommaIndex2
            End If

            'get name
            If Mid(strSeriesFormula, intSeriesBeginIndex + 1, 1) = "(" Then
                intLeftParenIndex = intSeriesBeginIndex + 1
                intRightParenIndex = InStr(intLeftParenIndex, strSeriesFormula, ")")
                strDataSheetName = Mid(strSeriesFormula, intLeftParenIndex + 1, intRightParenIndex - intLeftParenIndex - 1)
            ElseIf Mid(strSeriesFormula, intSeriesBeginIndex + 1, 1) = "{" Then
                intLeftBraceIndex = intSeriesBeginIndex + 1
                intSeriesEndIndex = InStr(intLeftBraceIndex, strSeriesFormula, "}")
                ' A literal array holds no "!" and so gives "".
                strDataSheetName = Mid(strSeriesFormula, intLeftBraceIndex, intSeriesEndIndex - intLeftBraceIndex + 1)
            Else
                intCommaIndex1 = intSeriesBeginIndex
                intCommaIndex2 = InStr(intCommaIndex1 + 1, strSeriesFormula, ",")
                strDataSheetName = Mid(strSeriesFormula, intCommaIndex1 + 1, intCommaIndex2 - intCommaIndex1 - 1)
            End If
            intCommaIndex1 = InStr(1, strDataSheetName, "!")
            If intCommaIndex1 > 1 Then
                ' Surrounding single and double quotes are trimmed, so "'My Sheet'!$A$1" gives "My
                ' Sheet". Only the first series is ever read.
                Return (Mid(strDataSheetName, 1, intCommaIndex1 - 1)).Trim(New Char() {"'", Chr(34)})
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '--Get the cell id.
    'Parameters:
    '   strCell - the cell string
    '   lngRowId - the rowid, if it is 0, then it is the whole column.
    '   lngColId - the colid, if it is 0, then it is the whole row.
    'Returns:
    '   True - correct
    '   False - incorrect
    'Notes:
    '   Here ZA1 is invalid cell.
    '-----------------------------------------------------------------
    Friend Function GetCellId(ByVal strCell As String, ByRef lngRowId As Integer, ByRef lngColId As Integer) As Boolean
        Dim intIndex As Integer
        Dim intCount As Short
        Dim strChar As String
        Dim strRow As String = ""
        Dim strCol As String = ""

        ' Letters must come before digits. Any other character, including "$", gives False. Lower
        ' case is accepted, and an empty string returns True with row 0 and column 0.
        GetCellId = False
        lngRowId = -1
        lngColId = -1

        intIndex = 1
        intCount = 0
        While intIndex <= Len(strCell)
            strChar = UCase(Mid(strCell, intIndex, 1))
            If Asc(strChar) >= Asc("0") And Asc(strChar) <= Asc("9") Then  '0-9
                strRow = strRow & strChar
                If intCount <= 1 Then
                    intCount = 2
                End If
            ElseIf Asc(strChar) >= Asc("A") And Asc(strChar) <= Asc("Z") Then  'A-Z
                strCol = strCol & strChar
                Select Case intCount
                    Case 0
                        intCount = 1
                    Case 1
                        If Len(strCol) > 2 Then
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            Else
                Return False
            End If
            intIndex = intIndex + 1
        End While

        '--Parsing
        'Row
        If strRow = "" Then
            lngRowId = 0
        Else
            lngRowId = CInt(strRow)
            ' An out-of-range row or column sets -1, but the function still returns True, so
            ' callers must test for -1. A digit run too long for Integer makes CInt throw, as
            ' there is no Try here.
            If lngRowId > 65536 Then lngRowId = -1
        End If
        'Column
        If strCol = "" Then
            lngColId = 0
        Else
            lngColId = Asc(Left(strCol, 1)) - 64
            If Len(strCol) = 2 Then
                ' Two letters give first*26 + second, so "AB" is 28 and "IV" is 256, while "IW"
                ' (257) and "ZA" (677) give -1.
                lngColId = lngColId * 26 + Asc(Mid(strCol, 2, 1)) - 64
                If lngColId > 256 Then lngColId = -1
            End If
        End If

        GetCellId = True
    End Function

    '--Get the cell id string.
    'Parameters:
    '   lngRowId - the rowid, if it is 0, then the whole column.
    '   lngColId - the colid, if it is 0, then the whole row.
    'Returns:
    '   the cell address string
    '-----------------------------------------------------------------
    Friend Function GetCellAddress(ByVal lngRowId As Integer, ByVal lngColId As Integer) As String
        '--column
        If lngColId = 0 Then
            GetCellAddress = ""
        Else
            If lngColId > 256 Or lngColId < 0 Then
                Return ""
            End If
            If lngColId > 26 Then
                ' For 27 to 256 two letters are built: 28 gives (27\26)=1, which is "A", and
                ' 28-26=2, which is "B", so the result is "AB". 256 gives "IV".
                GetCellAddress = Chr((lngColId - 1) \ 26 + 64) & Chr(lngColId - (lngColId - 1) \ 26 * 26 + 64)
            Else
                GetCellAddress = Chr(lngColId + 64)
            End If
        End If

        '--row
        If lngRowId = 0 Then
        Else
            ' An out-of-range row clears the column letters too, so the whole result is "".
            If lngRowId > 65536 Or lngRowId < 0 Then
                GetCellAddress = ""
            Else
                GetCellAddress = GetCellAddress & lngRowId
            End If
        End If
    End Function

    '--Get the cells' id.
    'Parameters:
    '   strRange - the range string
    '   lngBeginRow - the beginning rowid
    '   lngBeginCol - the beginning colid
    '   lngEndRow - the ending rowid
    '   lngEndCol - the ending colid
    'Returns:
    '   True - correct
    '   False - incorrect
    '-----------------------------------------------------------------
    Friend Function GetRangeCellId(ByVal strRange As String, ByRef lngBeginRow As Integer, ByRef lngBeginCol As Integer, _
                                   ByRef lngEndRow As Integer, ByRef lngEndCol As Integer) As Boolean
        Dim aRange() As String

        GetRangeCellId = False

        aRange = Split(UCase(strRange), ":")
        If UBound(aRange) <> 1 Then
            Return False
        End If
        If (GetCellId(Trim(aRange(0)), lngBeginRow, lngBeginCol) = True) Then
            If (GetCellId(Trim(aRange(1)), lngEndRow, lngEndCol) = True) Then
                GetRangeCellId = True

                '--check
                If (lngBeginRow = 0 And lngEndRow <> 0) Or (lngBeginRow <> 0 And lngEndRow = 0) Then Return False
                If (lngBeginCol = 0 And lngEndCol <> 0) Or (lngBeginCol <> 0 And lngEndCol = 0) Then Return False
            End If
        End If
    End Function

    '--Get the sheet's cell id.
    'Parameters:
    '   strCell - the cell string
    '   lngRowId - the rowid, if it is 0, then it is the whole column.
    '   lngColId - the colid, if it is 0, then it is the whole row.
    'Returns:
    '   True - correct
    '   False - incorrect
    '-----------------------------------------------------------------
    Friend Function GetSheetCellId(ByVal strCell As String, ByRef lngRowId As Integer, ByRef lngColId As Integer) As Boolean
        Dim intIndex As Integer
        Dim intCount As Short
        Dim strChar As String
        Dim strRow As String = ""
        Dim strCol As String = ""

        GetSheetCellId = False
        lngRowId = -1
        lngColId = -1

        intIndex = 1
        intCount = 0
        While intIndex <= Len(strCell)
            strChar = UCase(Mid(strCell, intIndex, 1))
            If Asc(strChar) >= Asc("0") And Asc(strChar) <= Asc("9") Then  '0-9
                ' Digits with no letter before them, such as "5" or "$5", set the column text to
                ' "0", which becomes column 1.
                If intCount = 0 Then
                    strCol = "0"
                    intCount = 1
                End If
                strRow = strRow & strChar
                If intCount <= 1 Then
                    intCount = 2
                End If
            ElseIf Asc(strChar) >= Asc("A") And Asc(strChar) <= Asc("Z") Then  'A-Z
                strCol = strCol & strChar
                Select Case intCount
                    Case 0
                        intCount = 1
                    Case 1
                        If Len(strCol) > 3 Then
                            Return False
                        End If
                    Case Else
                        Return False
                End Select
            ElseIf strChar = "$" Then
                'do nothing
            Else
                Return False
            End If
            intIndex = intIndex + 1
        End While

        '--Parsing
        'Row
        If strRow = "" Then
            lngRowId = 0
        Else
            ' Row ids are the written number plus one, so "0" is row 1 and "3999" is the last
            ' accepted row, 4000. A larger row leaves -1, yet the function still returns True.
            lngRowId = CInt(strRow) + 1
            If lngRowId > 4000 Then lngRowId = -1
        End If
        'Column
        If strCol = "" Then
            lngColId = 0
        ElseIf strCol = "0" Then
            lngColId = 1
        Else
            ' Letters count from 2: A is 2, Z is 27, AA is (2-1)*26+1+1 = 28, ZZ is 703 and AAA is
            ' 704. Only three-letter columns are checked against 4000.
            lngColId = Asc(Left(strCol, 1)) - 64 + 1
            If Len(strCol) > 1 Then
                lngColId = (lngColId - 1) * 26 + Asc(Mid(strCol, 2, 1)) - 64 + 1
            End If
            If Len(strCol) = 3 Then
                lngColId = (lngColId - 1) * 26 + Asc(Mid(strCol, 3, 1)) - 64 + 1
                If lngColId > 4000 Then lngColId = -1
            End If
        End If

        GetSheetCellId = True
    End Function

    '--Get the sheet's cell id string.
    'Parameters:
    '   lngRowId - the rowid, if it is 0, then the whole column.
    '   lngColId - the colid, if it is 0, then the whole row.
    'Returns:
    '   the cell address string
    '-----------------------------------------------------------------
    Friend Function GetSheetCellAddress(ByVal lngRowId As Integer, ByVal lngColId As Integer) As String
        Dim strCol As String
        Dim strRow As String
        strCol = ""
        strRow = ""

        '--column
        If lngColId = 0 Then
            GetSheetCellAddress = ""
        ElseIf lngColId > 4000 Or lngColId < 0 Then
            Return ""
        ElseIf lngColId = 1 Then
            GetSheetCellAddress = "0"
        ElseIf lngColId <= 27 Then
            GetSheetCellAddress = Chr(lngColId - 1 + 64)
        ElseIf lngColId <= 703 Then
            ' Column 1 is written as "0", 2 to 27 as A to Z, 28 to 703 as AA to ZZ, and from 704
            ' as three letters. For example 28 gives "AA", 703 gives "ZZ" and 704 gives "AAA".
            GetSheetCellAddress = Chr((lngColId - 2) \ 26 + 64) & Chr(lngColId - (lngColId - 2) \ 26 * 26 + 64 - 1)
        Else
            GetSheetCellAddress = Chr((lngColId - 28) \ 676 + 64) & _
                                  Chr((lngColId - (lngColId - 28) \ 676 * 676 - 2) \ 26 + 64) & _
                                  Chr(lngColId - (lngColId - 28) \ 676 * 676 - (lngColId - (lngColId - 28) \ 676 * 676 - 2) \ 26 * 26 + 64 - 1)
        End If

        '--row
        If (lngRowId > 4000) Or (lngRowId < 0) Then
            GetSheetCellAddress = ""
        ElseIf lngRowId = 0 Then
        Else
            ' Rows are written one lower than their id, so row id 1 becomes "0" and column 2, row
            ' 6 reads "A5".
            GetSheetCellAddress = GetSheetCellAddress & (lngRowId - 1)
        End If
    End Function

    '--Get the cells' id.
    'Parameters:
    '   strRange - the range string
    '   lngBeginRow - the beginning rowid
    '   lngBeginCol - the beginning colid
    '   lngEndRow - the ending rowid
    '   lngEndCol - the ending colid
    'Returns:
    '   True - correct
    '   False - incorrect
    '-----------------------------------------------------------------
    Friend Function GetSheetRangeCellId(ByVal strRange As String, ByRef lngBeginRow As Integer, ByRef lngBeginCol As Integer, _
                                        ByRef lngEndRow As Integer, ByRef lngEndCol As Integer) As Boolean
        Dim aRange() As String
        Dim strBeginCell As String
        Dim strEndCell As String

        GetSheetRangeCellId = False

        aRange = Split(UCase(strRange), ":")
        If UBound(aRange) <> 1 Then
            Return False
        End If
        strBeginCell = Trim(aRange(0))
        strEndCell = Trim(aRange(1))
        If (GetSheetCellId(strBeginCell, lngBeginRow, lngBeginCol) = True) Then
            If (GetSheetCellId(strEndCell, lngEndRow, lngEndCol) = True) Then
                GetSheetRangeCellId = True

                '--check
                If lngBeginCol = 1 Then ' it may be $
                    If lngEndCol = 1 Then ' it may be $
                        If Left(strBeginCell, 1) = "0" Then
                            If strBeginCell = "0" Then
                                lngBeginCol = 0
                                lngEndCol = 0
                            End If
                        Else
                            lngBeginCol = 0
                            lngEndCol = 0
                        End If
                    Else ' it may be $
                        ' A begin of "0" against a letters-only end, as in "0:C", is read as
                        ' columns 1 to 4 over whole columns, so its row 1 is cleared.
                        If lngEndRow = 0 AndAlso lngBeginRow = 1 Then 'rolname:
                            lngBeginRow = 0
                        End If
                    End If
                End If
                ' The same pairing rule applies after the adjustments above; a -1 still passes.
                If (lngBeginRow = 0 And lngEndRow <> 0) Or (lngBeginRow <> 0 And lngEndRow = 0) Then Return False
                If (lngBeginCol = 0 And lngEndCol <> 0) Or (lngBeginCol <> 0 And lngEndCol = 0) Then Return False
            End If
        End If
    End Function

    '--Get the cell format string.
    '   ex.  xx\@xx
    'Parameters:
    '   strCell - the cell string
    'Returns:
    '   the format string
    '-----------------------------------------------------------------
    Friend Function GetCellFormat(ByVal strCell As String) As String
        Dim intFormatEndIndex As Short
        ' Text longer than 32767 characters makes CShort throw.
        intFormatEndIndex = CShort(Len(strCell))
        While intFormatEndIndex >= 1
            ' Word cell text ends with a carriage return and Chr(7). These and line feeds are
            ' stripped from the end only, and text made only of them gives "".
            If Mid(strCell, intFormatEndIndex, 1) = ChrW(7) Or Mid(strCell, intFormatEndIndex, 1) = ChrW(13) Or _
               Mid(strCell, intFormatEndIndex, 1) = ChrW(10) Then
                intFormatEndIndex = intFormatEndIndex - 1
            Else
                Exit While
            End If
        End While
        GetCellFormat = Left(strCell, intFormatEndIndex)
    End Function

    '--Get the cell color which includes numeric format.
    'Parameters:
    '   wdRange - the range object
    '   lngColor1 - the numeric color
    '   lngColor2 - the positive numeric color
    '   lngColor3 - the negative numeric color
    'Notes:
    '       if a cell's formula is "house;city;0*\;\;currency", 
    '       then the first color is the color of "house;city",
    '       the second color is the color of "0*\;\;currency", 
    '       the third color is the color of "currency".
    '-----------------------------------------------------------------
    Public Sub GetCellColor(ByRef wdRange As Microsoft.Office.Interop.Word.Range, ByRef lngColor1 As Integer, ByRef lngColor2 As Integer,
                            ByRef lngColor3 As Integer)
        Dim intIndex As Integer
        Dim intPositiveIndex As Integer
        Dim intNegtiveIndex As Integer
        Dim intCharIndex As Integer
        Dim strFormat As String

        strFormat = GetCellFormat(wdRange.Text)
        intIndex = 1
        intPositiveIndex = 0
        While intIndex <= Len(strFormat)
            ' Only the first two unescaped semicolons count; a backslash skips the character after
            ' it. In "a\;b;c;d" they fall at positions 5 and 7.
            Select Case Mid(strFormat, intIndex, 1)
                Case ";"
                    If intPositiveIndex > 0 Then
                        intNegtiveIndex = intIndex
                        Exit While
                    Else
                        intPositiveIndex = intIndex
                    End If
                Case "\"
                    intIndex = intIndex + 1
                Case Else
                    'do nothing
            End Select
            intIndex = intIndex + 1
        End While

        If intPositiveIndex > 0 Then
            If intNegtiveIndex > 0 Then
                lngColor1 = wdRange.Characters(1).Font.Color
                ' Colour 2 is read from the character after the first semicolon, or from that
                ' semicolon when the section between is empty. Colour 3 works the same way after
                ' the second. With "a\;b;c;d" they come from characters 6 and 8.
                intCharIndex = CInt(IIf(intNegtiveIndex - intPositiveIndex - 1 > 0, _
                                              intPositiveIndex + 1, intPositiveIndex))
                ' Positions in the text are used directly as Characters indexes.
                lngColor2 = wdRange.Characters(intCharIndex).Font.Color
                intCharIndex = CInt(IIf(Len(strFormat) - intNegtiveIndex > 0, _
                                              intNegtiveIndex + 1, intNegtiveIndex))
                lngColor3 = wdRange.Characters(intCharIndex).Font.Color
            Else
                lngColor1 = wdRange.Characters(1).Font.Color
                intCharIndex = CInt(IIf(Len(strFormat) - intPositiveIndex > 0, _
                                              intPositiveIndex + 1, intPositiveIndex))
                lngColor2 = wdRange.Characters(intCharIndex).Font.Color
                ' With a single semicolon the third colour copies the first.
                lngColor3 = lngColor1
            End If
        Else
            ' With no semicolon all three take the colour of the whole range.
            lngColor1 = wdRange.Font.Color
            lngColor2 = lngColor1
            lngColor3 = lngColor1
        End If
    End Sub

    '--Get the field by special name.
    'Parameters:
    '   wdFields - the fields object
    '   strName - the bookmark name
    'Returns:
    '   the field 
    '-----------------------------------------------------------------
    Friend Function GetFieldByName(ByRef wdFields As Microsoft.Office.Interop.Word.Fields, ByVal strName As String) As Microsoft.Office.Interop.Word.Field
        Dim lngFieldType As Integer
        Dim strFieldName As String
        Dim aField As Microsoft.Office.Interop.Word.Field

        GetFieldByName = Nothing
        For Each aField In wdFields
            lngFieldType = aField.Type
            ' Only QUOTE and MERGEFIELD fields are compared, case-insensitively, against their
            ' displayed result. The first match is returned.
            If (lngFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldQuote) Or
               (lngFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldMergeField) Then
                strFieldName = aField.Result.Text
                If lngFieldType = Microsoft.Office.Interop.Word.WdFieldType.wdFieldMergeField Then
                    ' For MERGEFIELD the first and last characters are dropped, so "xNamex" compares
                    ' as "Name". A result shorter than two characters makes Mid throw, because the
                    ' length goes negative, and nothing here catches it.
                    strFieldName = Mid(strFieldName, 2, Len(strFieldName) - 2)
                End If
                If UCase(strFieldName) = UCase(strName) Then
                    GetFieldByName = aField
                    aField = Nothing
                    Return GetFieldByName
                End If
            End If
        Next aField
        aField = Nothing
    End Function

    '--Get field's format;
    'Parameters:
    '   strFieldText - the field's text
    'Returns:
    '   the format if any
    '-----------------------------------------------------------------
    Friend Function GetFieldFormat(ByVal strFieldText As String) As String
        Dim lngIndex As Integer
        Dim strWord As String

        GetFieldFormat = ""
        lngIndex = 1
        ' The first two words are read and discarded before looking for a \@ or \# switch.
        strWord = StringPro.strGetWordInCmdLine(strFieldText, lngIndex, True) 'ignore quote
        strWord = StringPro.strGetWordInCmdLine(strFieldText, lngIndex, True) 'ignore quote
        ' The loop ends only if strGetWordInCmdLine moves lngIndex forward on each call. When no
        ' switch is found the result stays "".
        While lngIndex <= Len(strFieldText)
            strWord = StringPro.strGetWordInCmdLine(strFieldText, lngIndex, True) 'ignore quote
            If strWord = "\@" Or strWord = "\#" Then
                GetFieldFormat = StringPro.strGetWordInCmdLine(strFieldText, lngIndex, False) 'include quote
                Exit While
            End If
        End While
    End Function

    '--set field value.
    '   exclude formula
    'Parameters:
    '   wdField - the field
    '   vntFieldValue - the field's value
    '-----------------------------------------------------------------
    Public Sub SetFieldValue(ByRef wdField As Microsoft.Office.Interop.Word.Field, ByRef vntFieldValue As Object)
        Dim intIndex As Integer
        Dim strText As String
        Dim strWord As String
        Dim wdRange As Microsoft.Office.Interop.Word.Range

        wdRange = wdField.Code
        strText = wdRange.Text
        intIndex = 1
        strWord = StringPro.strGetWordInCmdLine(strText, intIndex, True) 'ignore quote
        strWord = StringPro.strGetWordInCmdLine(strText, intIndex, True) 'ignore quote
        ' Everything after the second word is kept, so switches survive while the first two words
        ' are replaced by QUOTE and the quoted value. Only the code text changes; the field is not
        ' updated here.
        wdRange.Text = " QUOTE " & Chr(34) & vntFieldValue & Chr(34) & Mid(strText, intIndex)
        wdRange = Nothing
    End Sub

    '--Get the table inside a bookmark.
    'Returns:
    '   the first table of the bookmark's range, or Nothing when there is no such bookmark
    '-----------------------------------------------------------------
    Friend Function GetTableByBookmark(ByRef wdDocument As Microsoft.Office.Interop.Word.Document, ByVal strName As String) As Microsoft.Office.Interop.Word.Table
        Try
            If wdDocument.Bookmarks.Exists(strName) Then
                With wdDocument.Bookmarks.Item(strName).Range
                    If .Tables.Count > 0 Then Return .Tables(1)
                End With
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    '--Get the chart inside a bookmark.
    'Returns:
    '   the chart of the first inline shape in the bookmark that has one, or Nothing
    '-----------------------------------------------------------------
    Friend Function GetChartByBookmark(ByRef wdDocument As Microsoft.Office.Interop.Word.Document, ByVal strName As String) As Microsoft.Office.Interop.Word.Chart
        Try
            If wdDocument.Bookmarks.Exists(strName) Then
                With wdDocument.Bookmarks.Item(strName).Range
                    For intIndex As Integer = 1 To .InlineShapes.Count
                        If .InlineShapes(intIndex).HasChart Then Return .InlineShapes(intIndex).Chart
                    Next
                End With
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Module
