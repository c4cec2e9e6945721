' Stand-in for Microsoft Excel's object model (Microsoft Office, the host program, is not to be had
' here). A worksheet is a sparse grid of cell values; a chart's data in Word is one such sheet.
' Only the members the report generator calls.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
        xlShiftToRight = -4161
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftUp = -4162
        xlShiftToLeft = -4159
    End Enum

    ''' <summary>What Range.Copy without a destination put aside; Range.Insert then inserts it.</summary>
    Friend Module ExcelClipboard
        Friend Values As Object(,) ' 0-based, Nothing when nothing is copied
        Friend EntireRows As Boolean, EntireColumns As Boolean
    End Module

    Public Class Application
        Public Property Visible As Boolean

        ''' <summary>
        ''' An empty body: Excel's Quit closes the application, but here nothing happens.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly Sheet As Worksheet
        Private ReadOnly mApplication As New Application

        Friend Sub New(sheet As Worksheet)
            Me.Sheet = sheet
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return mApplication
            End Get
        End Property

        Public ReadOnly Property Worksheets As Worksheets
            Get
                Return New Worksheets(Sheet)
            End Get
        End Property

        ''' <summary>Chart sheets: a chart's workbook here has none.</summary>
        Public ReadOnly Property Charts As Charts
            Get
                Return New Charts()
            End Get
        End Property
    End Class

    Public Class Worksheets
        Private ReadOnly Sheet As Worksheet

        Friend Sub New(sheet As Worksheet)
            Me.Sheet = sheet
        End Sub

        ''' <summary>By number (1) or by name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Worksheet
            Get
                If TypeOf Index Is String Then
                    If String.Equals(CStr(Index), Sheet.Name, StringComparison.OrdinalIgnoreCase) Then Return Sheet
                ElseIf CInt(Index) = 1 Then
                    Return Sheet
                End If
                Throw New ArgumentException("Subscript out of range", "Index")
            End Get
        End Property
    End Class

    Public Class Charts
        Default Public ReadOnly Property Item(Index As Object) As Chart
            Get
                Throw New ArgumentException("Subscript out of range", "Index")
            End Get
        End Property
    End Class

    ''' <summary>Reached only from ExecuteExcel11Chart, which nothing calls.</summary>
    Public Class Chart
        Private ReadOnly mApplication As New Application
        Private ReadOnly mSeries As New SeriesCollection

        Public Function SeriesCollection(Optional Index As Object = Nothing) As Object
            If Word.Arg.Given(Index) Then Return mSeries.Item(CInt(Index))
            Return mSeries
        End Function

        Public ReadOnly Property Application As Application
            Get
                Return mApplication
            End Get
        End Property

        ''' <summary>
        ''' An empty body; in Excel, Refresh redraws the chart at once.
        ''' </summary>
        Public Sub Refresh()
        End Sub
    End Class

    Public Class SeriesCollection
        Friend Items As New List(Of Series)

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Series
            Get
                Return Items(Index - 1)
            End Get
        End Property
    End Class

    Public Class Series
        Public Property Formula As String = ""
    End Class

    Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576, MaxCol As Integer = 16384
        Friend Data As New Dictionary(Of Long, Object)
        Friend Name As String = "Sheet1"

        Friend Shared Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 100000L + c
        End Function

        Friend Function GetValue(r As Integer, c As Integer) As Object
            Dim v As Object = Nothing
            Data.TryGetValue(Key(r, c), v)
            Return v
        End Function

        Friend Sub SetValue(r As Integer, c As Integer, v As Object)
            If v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then
                Data.Remove(Key(r, c))
            Else
                Data(Key(r, c)) = v
            End If
        End Sub

        Friend Function Clone() As Worksheet
            Dim n As Worksheet = CType(MemberwiseClone(), Worksheet)
            n.Data = New Dictionary(Of Long, Object)(Data)
            Return n
        End Function

        ''' <summary>Last used row and column (0 when the sheet is empty).</summary>
        Friend Sub Bounds(ByRef maxR As Integer, ByRef maxC As Integer)
            maxR = 0 : maxC = 0
            For Each k In Data.Keys
                maxR = Math.Max(maxR, CInt(k \ 100000L)) : maxC = Math.Max(maxC, CInt(k Mod 100000L))
            Next
        End Sub

        Friend Overridable Function NewRange(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer) As Range
            Return New Range(Me, r1, c1, r2, c2)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return NewRange(1, 1, MaxRow, MaxCol)
            End Get
        End Property

        ''' <summary>An address ("A1", "$A$1:C3", "A:C", "2:4") or two corner ranges.</summary>
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim a As Range = If(TypeOf Cell1 Is Range, CType(Cell1, Range), Parse(CStr(Cell1)))
            If Not Word.Arg.Given(Cell2) Then Return a
            Dim b As Range = If(TypeOf Cell2 Is Range, CType(Cell2, Range), Parse(CStr(Cell2)))
            Return NewRange(Math.Min(a.R1, b.R1), Math.Min(a.C1, b.C1), Math.Max(a.R2, b.R2), Math.Max(a.C2, b.C2))
        End Function

        Public ReadOnly Property UsedRange As Range
            Get
                Dim minR As Integer = MaxRow, minC As Integer = MaxCol, maxR As Integer, maxC As Integer
                Bounds(maxR, maxC)
                If maxR = 0 Then Return NewRange(1, 1, 1, 1)
                For Each k In Data.Keys
                    minR = Math.Min(minR, CInt(k \ 100000L)) : minC = Math.Min(minC, CInt(k Mod 100000L))
                Next
                Return NewRange(minR, minC, maxR, maxC)
            End Get
        End Property

        Private Function Parse(address As String) As Range
            Dim parts() As String = address.Replace("$", "").Trim().Split(":"c)
            Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
            If parts.Length > 2 OrElse Not ParseCell(parts(0), r1, c1) OrElse Not ParseCell(parts(parts.Length - 1), r2, c2) Then
                Throw New ArgumentException("Invalid address: " & address)
            End If
            If r1 = 0 Then r1 = 1 : r2 = MaxRow
            If c1 = 0 Then c1 = 1 : c2 = MaxCol
            Return NewRange(Math.Min(r1, r2), Math.Min(c1, c2), Math.Max(r1, r2), Math.Max(c1, c2))
        End Function

        ''' <summary>Excel's A1 notation; a missing row or column gives 0 (whole column or row).</summary>
        Friend Overridable Function ParseCell(a As String, ByRef r As Integer, ByRef c As Integer) As Boolean
            a = a.ToUpperInvariant()
            Dim i As Integer = 0
            c = 0
            While i < a.Length AndAlso a(i) >= "A"c AndAlso a(i) <= "Z"c
                c = c * 26 + AscW(a(i)) - 64
                i += 1
            End While
            r = 0
            If i < a.Length AndAlso Not Integer.TryParse(a.Substring(i), r) Then Return False
            Return a.Length > 0 AndAlso r <= MaxRow AndAlso c <= MaxCol
        End Function
    End Class

    ''' <summary>A rectangle of cells on a sheet (rows R1..R2, columns C1..C2). View 1 or 2 is
    ''' the Rows or Columns collection of the rectangle.</summary>
    Public Class Range
        Friend Sheet As Worksheet
        Friend R1 As Integer, C1 As Integer, R2 As Integer, C2 As Integer
        Friend View As Integer

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.Sheet = sheet
            Me.R1 = r1 : Me.C1 = c1 : Me.R2 = r2 : Me.C2 = c2
        End Sub

        Private Function Sub1(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional view As Integer = 0) As Range
            Dim n As Range = Sheet.NewRange(r1, c1, r2, c2)
            n.View = view
            Return n
        End Function

        Private ReadOnly Property IsEntireRows As Boolean
            Get
                Return C1 = 1 AndAlso C2 = Worksheet.MaxCol
            End Get
        End Property

        Private ReadOnly Property IsEntireColumns As Boolean
            Get
                Return R1 = 1 AndAlso R2 = Worksheet.MaxRow
            End Get
        End Property

        ''' <summary>Cells(row, column) relative to the top left; a single index counts cells
        ''' (or rows, columns in the Rows and Columns views).</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim i As Integer = CInt(RowIndex)
                If Word.Arg.Given(ColumnIndex) Then
                    Dim r As Integer = R1 + i - 1, c As Integer = C1 + CInt(ColumnIndex) - 1
                    Return Sub1(r, c, r, c)
                End If
                Select Case View
                    Case 1 : Return Sub1(R1 + i - 1, C1, R1 + i - 1, C2)
                    Case 2 : Return Sub1(R1, C1 + i - 1, R2, C1 + i - 1)
                End Select
                Dim w As Integer = C2 - C1 + 1
                Return Sub1(R1 + (i - 1) \ w, C1 + (i - 1) Mod w, R1 + (i - 1) \ w, C1 + (i - 1) Mod w)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return Sub1(R1, C1, R2, C2)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case View
                    Case 1 : Return R2 - R1 + 1
                    Case 2 : Return C2 - C1 + 1
                End Select
                ' Excel raises an overflow error when a range holds more cells than an Integer can
                ' count. The whole sheet does: 1048576 x 16384 is about 17.2 billion. Here the
                ' count is capped at Integer.MaxValue instead.
                Return CInt(Math.Min(Integer.MaxValue, CLng(R2 - R1 + 1) * (C2 - C1 + 1)))
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return C1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Sub1(R1, C1, R2, C2, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Sub1(R1, C1, R2, C2, 2)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return Sub1(R1, 1, R2, Worksheet.MaxCol)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return Sub1(1, C1, Worksheet.MaxRow, C2)
            End Get
        End Property

        ''' <summary>One cell's value, or a 1-based two-dimensional array for several; setting
        ''' an array fills the cells from it, anything else fills every cell.</summary>
        Public Property Value As Object
            Get
                If R1 = R2 AndAlso C1 = C2 Then Return Sheet.GetValue(R1, C1)
                Dim a As Array = Array.CreateInstance(GetType(Object), New Integer() {R2 - R1 + 1, C2 - C1 + 1}, New Integer() {1, 1})
                For r As Integer = R1 To R2
                    For c As Integer = C1 To C2
                        a.SetValue(Sheet.GetValue(r, c), r - R1 + 1, c - C1 + 1)
                    Next
                Next
                Return a
            End Get
            Set(value As Object)
                ExcelClipboard.Values = Nothing
                Dim a As Array = TryCast(value, Array)
                For r As Integer = R1 To R2
                    For c As Integer = C1 To C2
                        If a Is Nothing Then
                            Sheet.SetValue(r, c, value)
                        ElseIf a.Rank = 2 Then
                            Dim i As Integer = a.GetLowerBound(0) + r - R1, j As Integer = a.GetLowerBound(1) + c - C1
                            If i <= a.GetUpperBound(0) AndAlso j <= a.GetUpperBound(1) Then Sheet.SetValue(r, c, a.GetValue(i, j))
                        ElseIf a.GetLowerBound(0) + c - C1 <= a.GetUpperBound(0) Then
                            Sheet.SetValue(r, c, a.GetValue(a.GetLowerBound(0) + c - C1))
                        End If
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Text As String
            Get
                ' Excel's Text gives the cell as displayed, through its number format, and Null
                ' for several cells whose texts differ. Here it is always the first cell's raw
                ' value turned to a string by CStr, with no format.
                Dim v As Object = Sheet.GetValue(R1, C1)
                If v Is Nothing Then Return ""
                Return CStr(v)
            End Get
        End Property

        ''' <summary>Moves cells: along rows (cells in columns lo..hi from row at) or along columns;
        ''' n > 0 opens n lines at "at", n &lt; 0 removes -n lines from "at".</summary>
        Private Sub Move(alongRows As Boolean, at As Integer, n As Integer, lo As Integer, hi As Integer)
            Dim d As New Dictionary(Of Long, Object)
            For Each kv In Sheet.Data
                Dim r As Integer = CInt(kv.Key \ 100000L), c As Integer = CInt(kv.Key Mod 100000L)
                Dim line As Integer = If(alongRows, r, c), other As Integer = If(alongRows, c, r)
                If other >= lo AndAlso other <= hi AndAlso line >= at Then
                    If n < 0 AndAlso line < at - n Then Continue For
                    line += n
                    ' Cells pushed past the last row or column are dropped here. Excel refuses
                    ' such an insert with an error when non-empty cells would leave the sheet.
                    If line > If(alongRows, Worksheet.MaxRow, Worksheet.MaxCol) Then Continue For
                End If
                d(If(alongRows, Worksheet.Key(line, other), Worksheet.Key(other, line))) = kv.Value
            Next
            Sheet.Data = d
        End Sub

        ''' <summary>Inserts cells here, shifting the rest down (or right); after a Copy the copied
        ''' cells are inserted with their values, as Excel's "insert copied cells".</summary>
        Public Function Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing) As Object
            ' CopyOrigin is ignored. In Excel it chooses which neighbours the inserted cells take
            ' their formatting from, and no formatting is kept here.
            Dim clip As Object(,) = ExcelClipboard.Values
            Dim h As Integer = R2 - R1 + 1, w As Integer = C2 - C1 + 1
            Dim rows As Boolean = IsEntireRows, cols As Boolean = IsEntireColumns AndAlso Not rows
            If clip IsNot Nothing Then
                h = clip.GetLength(0) : w = clip.GetLength(1)
                rows = ExcelClipboard.EntireRows : cols = ExcelClipboard.EntireColumns
            End If
            ' With Shift omitted, Excel picks the direction from the shape of the range. Here it
            ' is down, apart from entire rows and columns.
            Dim down As Boolean = If(Word.Arg.Given(Shift), CInt(Shift) <> XlInsertShiftDirection.xlShiftToRight, True)
            If rows Then
                Move(True, R1, h, 1, Worksheet.MaxCol)
            ElseIf cols Then
                Move(False, C1, w, 1, Worksheet.MaxRow)
            ElseIf down Then
                Move(True, R1, h, C1, C1 + w - 1)
            Else
                Move(False, C1, w, R1, R1 + h - 1)
            End If
            If clip IsNot Nothing Then
                For i As Integer = 0 To h - 1
                    For j As Integer = 0 To w - 1
                        Sheet.SetValue(If(cols, 1, R1) + i, If(rows, 1, C1) + j, clip(i, j))
                    Next
                Next
            End If
            Return True
        End Function

        Public Function Delete(Optional Shift As Object = Nothing) As Object
            ExcelClipboard.Values = Nothing
            Dim h As Integer = R2 - R1 + 1, w As Integer = C2 - C1 + 1
            If IsEntireRows Then
                Move(True, R1, -h, 1, Worksheet.MaxCol)
            ElseIf IsEntireColumns Then
                Move(False, C1, -w, 1, Worksheet.MaxRow)
            ElseIf Word.Arg.Given(Shift) AndAlso CInt(Shift) = XlDeleteShiftDirection.xlShiftToLeft Then
                Move(False, C1, -w, R1, R2)
            Else
                ' With Shift omitted, Excel decides from the range's shape. Here any Shift but
                ' xlShiftToLeft, or none, shifts cells up.
                Move(True, R1, -h, C1, C2)
            End If
            Return True
        End Function

        ''' <summary>Copies the values to Destination's top left, or puts them aside for Insert.</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Dim maxR As Integer, maxC As Integer
            Sheet.Bounds(maxR, maxC)
            Dim lastR As Integer = If(IsEntireColumns, Math.Max(maxR, 1), R2), lastC As Integer = If(IsEntireRows, Math.Max(maxC, 1), C2)
            Dim v(lastR - R1, lastC - C1) As Object
            For r As Integer = R1 To lastR
                For c As Integer = C1 To lastC
                    v(r - R1, c - C1) = Sheet.GetValue(r, c)
                Next
            Next
            ' With a Destination, only values are written; Excel's Copy also carries formulas and
            ' formats.
            If Word.Arg.Given(Destination) Then
                Dim d As Range = CType(Destination, Range)
                For i As Integer = 0 To lastR - R1
                    For j As Integer = 0 To lastC - C1
                        d.Sheet.SetValue(d.R1 + i, d.C1 + j, v(i, j))
                    Next
                Next
            Else
                ExcelClipboard.Values = v
                ExcelClipboard.EntireRows = IsEntireRows
                ExcelClipboard.EntireColumns = IsEntireColumns AndAlso Not IsEntireRows
            End If
            Return True
        End Function

        Public Function ClearContents() As Object
            ExcelClipboard.Values = Nothing
            Dim gone As New List(Of Long)
            For Each k In Sheet.Data.Keys
                Dim r As Integer = CInt(k \ 100000L), c As Integer = CInt(k Mod 100000L)
                If r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2 Then gone.Add(k)
            Next
            For Each k In gone
                Sheet.Data.Remove(k)
            Next
            Return True
        End Function

        Public Function Clear() As Object
            ' Excel's Clear also removes formats and comments. With only values kept here, it does
            ' the same as ClearContents.
            Return ClearContents()
        End Function
    End Class

End Namespace
