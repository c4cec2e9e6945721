Imports Graph = Microsoft.Office.Interop.Graph

Namespace WDReport

    ''' <summary>
    ''' Fills an MSGraph datasheet as ExcelChart fills a worksheet. Only the sheet and its
    ''' addresses differ: the datasheet's header column is "0" and its header row is row 0, so
    ''' "A1" is Cells(2, 2).
    ''' </summary>
    Friend Class GraphChart
        Inherits ExcelChart

        Friend Datasheet As Graph.DataSheet

        Friend Shadows Sub Initialize()

            MyBase.Initialize()

            Datasheet = Nothing

        End Sub

        Protected Overrides ReadOnly Property Sheet As Object
            Get
                Return Datasheet
            End Get
        End Property

        Protected Overrides Function CellId(ByVal strCell As String, ByRef lngRow As Integer, ByRef lngCol As Integer) As Boolean
            Return GetSheetCellId(strCell, lngRow, lngCol)
        End Function

        Protected Overrides Function RangeCellId(ByVal strRange As String, ByRef lngBeginRow As Integer, ByRef lngBeginCol As Integer, _
                                                 ByRef lngEndRow As Integer, ByRef lngEndCol As Integer) As Boolean
            Return GetSheetRangeCellId(strRange, lngBeginRow, lngBeginCol, lngEndRow, lngEndCol)
        End Function

        Protected Overrides Function CellAddress(ByVal lngRow As Integer, ByVal lngCol As Integer) As String
            Return GetSheetCellAddress(lngRow, lngCol)
        End Function

    End Class

End Namespace
