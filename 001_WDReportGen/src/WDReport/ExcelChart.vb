Imports WDReportGen.WDReport.StringPro
Imports Excel = Microsoft.Office.Interop.Excel

Namespace WDReport

    ''' <summary>
    ''' Fills the data sheet of a chart as TableReport fills a table: CELL gives the cells of the
    ''' first record, and each further record goes one range lower (FILLORDER=COL: one range to the
    ''' right). VAR inserts the rows or columns it needs, FIX writes over the cells already there
    ''' (with COPYRANGE, over a copy of the template's range); a GROUP level with a longer range gets
    ''' a copy of it where its group changes, as in TableReport.
    ''' The sheet is used through Sheet and the address helpers below, which GraphChart swaps.
    ''' </summary>
    Friend Class ExcelChart
        Inherits ReportBase

        Protected Structure CellStruct
            Public Row As Integer
            Public Column As Integer
        End Structure

        ' Cells(i) is the cell of Fields(i) for the first record.
        Private Cells() As CellStruct
        ' The range of each GROUP level, then at the last index the range one record takes; a row
        ' or column of 0 means whole columns or rows.
        Private LevelBegin() As CellStruct, LevelEnd() As CellStruct
        ' True when a GROUP level's range is longer than the record's: then, as TableReport's
        ' ProcessByRecord, each record gets a copy of the range of the level that changed, inserted
        ' where the template now begins (Inserted rows or columns below or right of where it was).
        Private IsByRecord As Boolean
        Private Inserted As Integer

        Friend Worksheet As Excel.Worksheet

        Friend Sub New()

            Initialize()

        End Sub

        Friend Shadows Sub Initialize()

            MyBase.Initialize()

            Worksheet = Nothing

            ReDim Cells(-1)

        End Sub

        Protected Overridable ReadOnly Property Sheet As Object
            Get
                Return Worksheet
            End Get
        End Property

        Protected Overridable Function CellId(ByVal strCell As String, ByRef lngRow As Integer, ByRef lngCol As Integer) As Boolean
            Return GetCellId(strCell, lngRow, lngCol)
        End Function

        Protected Overridable Function RangeCellId(ByVal strRange As String, ByRef lngBeginRow As Integer, ByRef lngBeginCol As Integer, _
                                                   ByRef lngEndRow As Integer, ByRef lngEndCol As Integer) As Boolean
            Return GetRangeCellId(strRange, lngBeginRow, lngBeginCol, lngEndRow, lngEndCol)
        End Function

        Protected Overridable Function CellAddress(ByVal lngRow As Integer, ByVal lngCol As Integer) As String
            Return GetCellAddress(lngRow, lngCol)
        End Function

        Public Overrides Sub ParseCellList()

            Dim i As Integer, iCount As Integer
            Dim aryString(MaxItemsOfListCount - 1) As String

            ReDim Cells(Fields.Count - 1)

            SplitList(CellListString, iCount, aryString)
            If iCount = 0 OrElse aryString(0) = "" Then
                Throw New ApplicationException("Syntax error. There is a lack of the parameter ""CELL"".")
            End If

            For i = 0 To Fields.Count - 1
                If i < iCount AndAlso aryString(i) <> "" Then
                    If Not CellId(aryString(i), Cells(i).Row, Cells(i).Column) OrElse Cells(i).Row < 1 Or Cells(i).Column < 1 Then
                        Throw New ApplicationException("Syntax error. Failed to parse cell '" & aryString(i) & "'.")
                    End If
                ElseIf FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    ' A field with no cell goes right of the previous one, or below it by column.
                    Cells(i).Row = Cells(i - 1).Row
                    Cells(i).Column = Cells(i - 1).Column + 1
                Else
                    Cells(i).Row = Cells(i - 1).Row + 1
                    Cells(i).Column = Cells(i - 1).Column
                End If
            Next

        End Sub

        Public Overrides Sub ParseRange()

            Dim i As Integer, Detail As Integer = GroupString.Count

            ' The default range holds the cells of the fields in no group along the fill direction,
            ' and is whole rows (by column: whole columns) across it.
            ReDim LevelBegin(Detail), LevelEnd(Detail)
            LevelBegin(Detail) = Cells(Groups(Detail).Fields(0).Index)
            LevelEnd(Detail) = LevelBegin(Detail)
            For i = 1 To Groups(Detail).Fields.Count - 1
                Hold(LevelBegin(Detail), LevelEnd(Detail), Cells(Groups(Detail).Fields(i).Index))
            Next

            If RangeString <> "" Then
                ParseRangeString(RangeString, LevelBegin(Detail), LevelEnd(Detail))
            ElseIf FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                LevelBegin(Detail).Column = 0
                LevelEnd(Detail).Column = 0
            Else
                LevelBegin(Detail).Row = 0
                LevelEnd(Detail).Row = 0
            End If

        End Sub

        ' A GROUP level's range is its GROUPRANGE, or by default the next level's range grown to
        ' hold the group's cells. As in TableReport, a fix report can't take longer group ranges.
        Public Overrides Sub ParseGroupRange()

            Dim i As Integer, k As Integer

            IsByRecord = False
            For i = GroupString.Count - 1 To 0 Step -1
                LevelBegin(i) = LevelBegin(i + 1)
                LevelEnd(i) = LevelEnd(i + 1)
                For k = 0 To Groups(i).Fields.Count - 1
                    Hold(LevelBegin(i), LevelEnd(i), Cells(Groups(i).Fields(k).Index))
                Next
                If i < GroupRangeString.Count AndAlso GroupRangeString(i) <> "" Then
                    ParseRangeString(GroupRangeString(i), LevelBegin(i), LevelEnd(i))
                End If
                If LevelSize(i) > LevelSize(GroupString.Count) Then IsByRecord = True
            Next

            If IsByRecord And ReportType = ReportTypes.FixTableReport Then
                Throw New ApplicationException("The grouprange of groups should be same as the range in the fix table report.")
            End If

        End Sub

        ' Grows the range rngBegin:rngEnd to hold Cell; whole rows or columns (0) stay whole.
        Private Shared Sub Hold(ByRef rngBegin As CellStruct, ByRef rngEnd As CellStruct, ByVal Cell As CellStruct)

            If rngBegin.Row > 0 Then
                rngBegin.Row = Math.Min(rngBegin.Row, Cell.Row)
                rngEnd.Row = Math.Max(rngEnd.Row, Cell.Row)
            End If
            If rngBegin.Column > 0 Then
                rngBegin.Column = Math.Min(rngBegin.Column, Cell.Column)
                rngEnd.Column = Math.Max(rngEnd.Column, Cell.Column)
            End If

        End Sub

        ' Puts the range strRange in place of rngBegin:rngEnd, which it must hold. Across the fill
        ' direction either may be whole rows (column 0) or whole columns (row 0).
        Private Sub ParseRangeString(ByVal strRange As String, ByRef rngBegin As CellStruct, ByRef rngEnd As CellStruct)

            Dim rngNewBegin As CellStruct, rngNewEnd As CellStruct
            Dim isRowOrder As Boolean = (FillOrder = ReportBase.FillOrders.SameInGroupLevel)

            If Not RangeCellId(strRange, rngNewBegin.Row, rngNewBegin.Column, rngNewEnd.Row, rngNewEnd.Column) _
                OrElse Not Holds(rngNewBegin.Row, rngNewEnd.Row, rngBegin.Row, rngEnd.Row, Not isRowOrder) _
                OrElse Not Holds(rngNewBegin.Column, rngNewEnd.Column, rngBegin.Column, rngEnd.Column, isRowOrder) Then
                Throw New ApplicationException("Syntax error. Failed to parse range '" & strRange & "'. It should hold " & _
                    CellAddress(rngBegin.Row, rngBegin.Column) & ":" & CellAddress(rngEnd.Row, rngEnd.Column) & ".")
            End If
            rngBegin = rngNewBegin
            rngEnd = rngNewEnd

        End Sub

        ' Whether the rows (or columns) lngFirst to lngLast hold lngBegin to lngEnd.
        Private Shared Function Holds(ByVal lngFirst As Integer, ByVal lngLast As Integer, ByVal lngBegin As Integer, ByVal lngEnd As Integer, _
                                      ByVal isAcross As Boolean) As Boolean
            Return (isAcross And (lngFirst = 0 Or lngBegin = 0)) Or (lngFirst > 0 And lngFirst <= lngBegin And lngLast >= lngEnd)
        End Function

        ' The row of Cell, or by column its column.
        Private Function Along(ByVal Cell As CellStruct) As Integer
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then Return Cell.Row
            Return Cell.Column
        End Function

        ' The number of rows (by column: columns) of the range of level Level.
        Private Function LevelSize(ByVal Level As Integer) As Integer
            Return Along(LevelEnd(Level)) - Along(LevelBegin(Level)) + 1
        End Function

        ' The address of Cell moved Offset rows down (by column: columns right).
        Private Function MovedAddress(ByVal Cell As CellStruct, ByVal Offset As Integer) As String
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then Return CellAddress(Cell.Row + Offset, Cell.Column)
            Return CellAddress(Cell.Row, Cell.Column + Offset)
        End Function

        ' The address of Count rows (by column: columns) from First on, across the range of Level.
        Private Function LinesAddress(ByVal Level As Integer, ByVal First As Integer, ByVal Count As Integer) As String
            Return MovedAddress(LevelBegin(Level), First - Along(LevelBegin(Level))) & ":" & _
                   MovedAddress(LevelEnd(Level), First + Count - 1 - Along(LevelEnd(Level)))
        End Function

        ' The address of Count ranges from the range of record Index on (0 is the template's).
        Private Function RangeAddress(ByVal Index As Integer, Optional ByVal Count As Integer = 1) As String
            Dim Detail As Integer = GroupString.Count
            Return LinesAddress(Detail, Along(LevelBegin(Detail)) + Index * LevelSize(Detail), Count * LevelSize(Detail))
        End Function

        ' The whole rows (by column: columns) of the cells at Address.
        Private Function WholeLines(ByVal Address As String) As Object
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then Return Sheet.Range(Address).EntireRow
            Return Sheet.Range(Address).EntireColumn
        End Function

        Private Sub FillData()

            Dim i As Integer, j As Integer, k As Integer, n As Integer
            Dim Level As Integer, At As Integer, Size As Integer, Offset As Integer

            ' As in TableReport: above 1 a record count, up to 1 a share of the first buffer.
            If RecordIntervalInLog = 0 And StartUp.recordIntervalInLog > 0 Then
                If StartUp.recordIntervalInLog > 1 Then
                    RecordIntervalInLog = CInt(StartUp.recordIntervalInLog)
                Else
                    RecordIntervalInLog = CInt(RecordCount * StartUp.recordIntervalInLog)
                End If
            End If

            For i = 0 To RecordCountInBuffer - 1
                n = i + RecordCount - RecordCountInBuffer
                wrf.ShowProcessRecords(n + 1, RecordCount, RecordIntervalInLog)
                If IsByRecord Then
                    ' The changed level's template range, now after the output, is copied into new
                    ' rows at the output's end; the record's cells of that level and the deeper
                    ' ones lie in the copy.
                    Level = DataGroupLevel(i)
                    Size = LevelSize(Level)
                    At = Along(LevelBegin(0)) + Inserted
                    WholeLines(LinesAddress(Level, At, Size)).Insert()
                    Inserted += Size
                    If IsCopyRange Then
                        Sheet.Range(LinesAddress(Level, Along(LevelBegin(Level)) + Inserted, Size)).Copy(Sheet.Range(LinesAddress(Level, At, Size)))
                    End If
                    Offset = At - Along(LevelBegin(Level))
                Else
                    ' Ranges past the template's get a copy of the first range, whose cells are
                    ' then all written over.
                    If IsCopyRange And n >= RangeCount Then Sheet.Range(RangeAddress(0)).Copy(Sheet.Range(RangeAddress(n)))
                    Level = 0
                    Offset = n * LevelSize(GroupString.Count)
                End If
                For j = GroupString.Count To Level Step -1
                    For k = 0 To Groups(j).Fields.Count - 1
                        Sheet.Range(MovedAddress(Cells(Groups(j).Fields(k).Index), Offset)).Value = DataBuffer(i, Groups(j).Fields(k).Index)
                    Next
                Next
            Next

        End Sub

        Public Sub Run()

            Dim Slots As Integer

            If Sheet Is Nothing Then
                Throw New ApplicationException("The worksheet of the chart is not set.")
            ElseIf DataReader Is Nothing OrElse DataReader.IsClosed Then
                Throw New ApplicationException("The DataReader object is closed.")
            End If

            ' A fix report has one range and never grows.
            If ReportType = ReportTypes.FixTableReport Then RangeCount = 1

            ParseField()
            ParseGroup()
            ParseCellList()
            ParseRange()
            ParseGroupRange()

            Try
                ' The template holds RangeCount ranges; a grid report inserts one per further record.
                Slots = RangeCount
                Inserted = 0
                Do
                    If GroupString.Count > 0 Then
                        ReadByGroup(DataReader, Groups)
                    Else
                        Read(DataReader)
                    End If

                    If ReportType = ReportTypes.GridReport And RecordCount > Slots And Not IsByRecord Then
                        WholeLines(RangeAddress(Slots, RecordCount - Slots)).Insert()
                        Slots = RecordCount
                    End If

                    FillData()
                Loop Until ReadFinished

                If RecordCount = 0 Then
                    If NoDataAction = NoDataActions.DeleteRange Then
                        Sheet.Range(RangeAddress(0, RangeCount)).ClearContents()
                    ElseIf NoDataAction = NoDataActions.DeleteTable Then
                        Sheet.Cells.ClearContents()
                    End If
                ElseIf IsByRecord Then
                    ' The template's ranges, left after the output, go.
                    WholeLines(LinesAddress(0, Along(LevelBegin(0)) + Inserted, LevelSize(0))).Delete()
                ElseIf ReportType = ReportTypes.GridReport And RecordCount < RangeCount Then
                    ' The template's ranges left unused go.
                    WholeLines(RangeAddress(RecordCount, RangeCount - RecordCount)).Delete()
                End If

            Catch ex As ApplicationException
                Throw ex
            Catch ex As Exception
                Throw New Exception("Error in ExcelChart. " & ex.Message)
            End Try

        End Sub

    End Class

End Namespace
