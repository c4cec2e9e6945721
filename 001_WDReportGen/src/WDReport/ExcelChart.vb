Imports WDReportGen.WDReport.StringPro
Imports Excel = Microsoft.Office.Interop.Excel

Namespace WDReport

    ''' <summary>
    ''' Fills the data sheet of a chart as TableReport fills a table: CELL gives the cells of the
    ''' first record, and each further record goes one range lower (FILLORDER=COL: one range to the
    ''' right). VAR inserts the rows or columns it needs, FIX writes over the cells already there.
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
        ' The range one record takes; a row or column of 0 means whole columns or rows.
        Private BeginCell As CellStruct, EndCell As CellStruct
        Private Height As Integer, Width As Integer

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

            Dim i As Integer
            Dim rngBegin As CellStruct, rngEnd As CellStruct
            Dim isRowOrder As Boolean

            ' The default range is the rectangle of the cells.
            BeginCell = Cells(0)
            EndCell = Cells(0)
            For i = 1 To Cells.Count - 1
                BeginCell.Row = Math.Min(BeginCell.Row, Cells(i).Row)
                BeginCell.Column = Math.Min(BeginCell.Column, Cells(i).Column)
                EndCell.Row = Math.Max(EndCell.Row, Cells(i).Row)
                EndCell.Column = Math.Max(EndCell.Column, Cells(i).Column)
            Next

            If RangeString <> "" Then
                ' RANGE must hold the cells. Across the fill direction it may be whole rows
                ' (column 0) or whole columns (row 0).
                isRowOrder = (FillOrder = ReportBase.FillOrders.SameInGroupLevel)
                If Not RangeCellId(RangeString, rngBegin.Row, rngBegin.Column, rngEnd.Row, rngEnd.Column) _
                    OrElse Not ((rngBegin.Row = 0 And Not isRowOrder) Or (rngBegin.Row > 0 And rngBegin.Row <= BeginCell.Row And rngEnd.Row >= EndCell.Row)) _
                    OrElse Not ((rngBegin.Column = 0 And isRowOrder) Or (rngBegin.Column > 0 And rngBegin.Column <= BeginCell.Column And rngEnd.Column >= EndCell.Column)) Then
                    Throw New ApplicationException("Syntax error. Failed to parse range '" & RangeString & "'. It should hold " & _
                        CellAddress(BeginCell.Row, BeginCell.Column) & ":" & CellAddress(EndCell.Row, EndCell.Column) & ".")
                End If
                BeginCell = rngBegin
                EndCell = rngEnd
            End If

            Height = EndCell.Row - BeginCell.Row + 1
            Width = EndCell.Column - BeginCell.Column + 1

        End Sub

        ' Charts have no group ranges: with GROUP, ReadByGroup writes a group's values only on the
        ' first record of the group.
        Public Overrides Sub ParseGroupRange()
        End Sub

        ' The address of Count ranges from the range of record Index on (0 is the template's).
        Private Function RangeAddress(ByVal Index As Integer, Optional ByVal Count As Integer = 1) As String

            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                Return CellAddress(BeginCell.Row + Index * Height, BeginCell.Column) & ":" & _
                       CellAddress(BeginCell.Row + (Index + Count) * Height - 1, EndCell.Column)
            Else
                Return CellAddress(BeginCell.Row, BeginCell.Column + Index * Width) & ":" & _
                       CellAddress(EndCell.Row, BeginCell.Column + (Index + Count) * Width - 1)
            End If

        End Function

        ' Inserts whole rows (by column: columns) for Count ranges at the range of record Index,
        ' copying the template's range into each when IsCopyRange.
        Private Sub InsertRanges(ByVal Index As Integer, ByVal Count As Integer)

            Dim k As Integer

            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                Sheet.Range(RangeAddress(Index, Count)).EntireRow.Insert()
            Else
                Sheet.Range(RangeAddress(Index, Count)).EntireColumn.Insert()
            End If

            If IsCopyRange Then
                For k = Index To Index + Count - 1
                    Sheet.Range(RangeAddress(0)).Copy(Sheet.Range(RangeAddress(k)))
                Next
            End If

        End Sub

        Private Sub FillData()

            Dim i As Integer, j As Integer, n As Integer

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
                For j = 0 To Fields.Count - 1
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        Sheet.Range(CellAddress(Cells(j).Row + n * Height, Cells(j).Column)).Value = DataBuffer(i, j)
                    Else
                        Sheet.Range(CellAddress(Cells(j).Row, Cells(j).Column + n * Width)).Value = DataBuffer(i, j)
                    End If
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
                Do
                    If GroupString.Count > 0 Then
                        ReadByGroup(DataReader, Groups)
                    Else
                        Read(DataReader)
                    End If

                    If ReportType = ReportTypes.GridReport And RecordCount > Slots Then
                        InsertRanges(Slots, RecordCount - Slots)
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
                ElseIf ReportType = ReportTypes.GridReport And RecordCount < RangeCount Then
                    ' The template's ranges left unused go.
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        Sheet.Range(RangeAddress(RecordCount, RangeCount - RecordCount)).EntireRow.Delete()
                    Else
                        Sheet.Range(RangeAddress(RecordCount, RangeCount - RecordCount)).EntireColumn.Delete()
                    End If
                End If

            Catch ex As ApplicationException
                Throw ex
            Catch ex As Exception
                Throw New Exception("Error in ExcelChart. " & ex.Message)
            End Try

        End Sub

    End Class

End Namespace
