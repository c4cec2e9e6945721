' Stand-in for Microsoft Word's object model (Microsoft Office, the host program, is not to be had
' here). Only the types and members the report generator calls, with Word's numeric values.
' The text model is in WordText.vb, the file format in WordXml.vb.
Imports System.Collections
Imports System.Collections.Generic
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Word

    Public Enum WdWrapType
        wdWrapSquare = 0
        wdWrapTight = 1
        wdWrapThrough = 2
        wdWrapNone = 3
        wdWrapTopBottom = 4
        wdWrapInline = 7
    End Enum

    Public Enum WdDeleteCells
        wdDeleteCellsShiftLeft = 0
        wdDeleteCellsShiftUp = 1
        wdDeleteCellsEntireRow = 2
        wdDeleteCellsEntireColumn = 3
    End Enum

    Public Enum WdFieldType
        wdFieldEmpty = -1
        wdFieldQuote = 35
        wdFieldMergeField = 59
        wdFieldDocVariable = 64
    End Enum

    Friend Module Arg
        Friend Function Given(o As Object) As Boolean
            Return o IsNot Nothing AndAlso Not TypeOf o Is System.Reflection.Missing
        End Function

        ''' <summary>The item of l named Index (in any case), or numbered Index from 1.</summary>
        Friend Function ByNameOrNumber(Of T As Class)(l As List(Of T), Index As Object, name As Func(Of T, String)) As T
            Dim x As T = Nothing
            If TypeOf Index Is String Then
                x = l.Find(Function(y) String.Equals(name(y), CStr(Index), StringComparison.OrdinalIgnoreCase))
            ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= l.Count Then
                x = l(CInt(Index) - 1)
            End If
            If x Is Nothing Then Throw New ArgumentException("The requested member of the collection does not exist.", "Index")
            Return x
        End Function
    End Module

    ''' <summary>A 1-based collection whose items List gives afresh on each use.</summary>
    Public MustInherit Class WordCollection(Of T)
        Implements IEnumerable

        Friend MustOverride Function List() As List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As T
            Get
                Dim l As List(Of T) = List()
                If Index < 1 OrElse Index > l.Count Then Throw New ArgumentOutOfRangeException("Index", "The requested member of the collection does not exist.")
                Return l(Index - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List().GetEnumerator()
        End Function
    End Class

    Public Class Application
        Private ReadOnly mDocuments As Documents
        Public Property Visible As Boolean
        Public Property ScreenUpdating As Boolean = True

        Public Sub New()
            mDocuments = New Documents()
        End Sub

        Public ReadOnly Property Documents As Documents
            Get
                Return mDocuments
            End Get
        End Property

        ''' <summary>The selection of the document opened last.</summary>
        Public ReadOnly Property Selection As Selection
            Get
                If mDocuments.Active Is Nothing Then Return Nothing
                Return mDocuments.Active.Sel
            End Get
        End Property

        ''' <summary>
        ''' This only forgets the active document: SaveChanges is ignored and nothing is saved.
        ''' Word's Quit closes every document and saves or prompts according to SaveChanges.
        ''' </summary>
        Public Sub Quit(Optional SaveChanges As Object = Nothing)
            mDocuments.Active = Nothing
        End Sub
    End Class

    Public Class Documents
        Friend Active As Document

        Public Function Open(FileName As Object) As Document
            Active = Document.Load(CStr(FileName))
            Return Active
        End Function
    End Class

    Partial Public Class Document
        Friend Sub New()
            Sel = New Selection(Me)
        End Sub

        Public Function Range(Optional Start As Object = Nothing, Optional [End] As Object = Nothing) As Range
            Dim s As Integer = If(Given(Start), Clamp(CInt(Start)), 0)
            Dim e As Integer = If(Given([End]), Clamp(CInt([End])), Chars.Count)
            Return New Range(Me, s, Math.Max(s, e))
        End Function

        Public ReadOnly Property Content As Range
            Get
                Return Range()
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(Me, Nothing, Nothing)
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return New Bookmarks(Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Range())
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Range())
            End Get
        End Property

        Public ReadOnly Property Shapes As Shapes
            Get
                Return New Shapes(Me)
            End Get
        End Property

        Public ReadOnly Property Variables As Variables
            Get
                Return New Variables(Me)
            End Get
        End Property

        Public Sub SaveAs(FileName As Object)
            Save(CStr(FileName))
        End Sub

        ''' <summary>
        ''' An empty body: the document stays open, stays the one Application.Selection uses if it
        ''' was opened last, and SaveChanges is ignored. Word's Close removes the document from
        ''' Documents and saves as SaveChanges says.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
        End Sub
    End Class

    Public Class Range
        Friend Doc As Document
        Friend S As Integer, E As Integer

        Friend Sub New(d As Document, s As Integer, e As Integer)
            Doc = d
            Me.S = s
            Me.E = e
            d.Track(Me)
        End Sub

        Public Property Start As Integer
            Get
                Return S
            End Get
            Set(value As Integer)
                S = Doc.Clamp(value)
                If E < S Then E = S
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return E
            End Get
            Set(value As Integer)
                E = Doc.Clamp(value)
                If S > E Then S = E
            End Set
        End Property

        Public Property Text As String
            Get
                Return Doc.GetText(S, E)
            End Get
            Set(value As String)
                Doc.SetText(Me, value)
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Characters As Characters
            Get
                Return New Characters(Me)
            End Get
        End Property

        Public ReadOnly Property Paragraphs As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property Bookmarks As Bookmarks
            Get
                Return New Bookmarks(Doc, Me)
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(Doc, Me, Nothing)
            End Get
        End Property

        Public ReadOnly Property InlineShapes As InlineShapes
            Get
                Return New InlineShapes(Me)
            End Get
        End Property

        Public Sub Copy()
            Doc.CopyPlain(S, E)
        End Sub

        Public Sub Cut()
            Copy()
            Doc.RemoveContent(S, E)
        End Sub

        ''' <summary>Replaces the range with the clipboard; the range then covers what was pasted.</summary>
        Public Sub Paste()
            Dim e2 As Integer
            Dim s2 As Integer = Doc.PasteAt(S, E, e2)
            S = s2
            E = e2
        End Sub

        Public Function InRange(Range As Range) As Boolean
            Return S >= Range.S AndAlso E <= Range.E
        End Function
    End Class

    Public Class Font
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub

        ''' <summary>The colour of the range's text (of its mark when it has none); 9999999 when mixed.</summary>
        Public Property Color As Integer
            Get
                Dim d As Document = R.Doc, found As Boolean = False, col As Integer = Ch.AutoColor
                For i As Integer = R.S To R.E - 1
                    Dim c As Ch = d.Chars(i)
                    If (c.Kind = ChKind.Text AndAlso c.C <> vbCr) OrElse c.Kind = ChKind.Picture Then
                        If found AndAlso c.Color <> col Then Return 9999999
                        found = True : col = c.Color
                    End If
                Next
                If Not found AndAlso R.S < d.Chars.Count Then col = d.Chars(R.S).Color
                Return col
            End Get
            Set(value As Integer)
                If value = 9999999 Then Return ' wdUndefined names no colour: nothing changes
                For i As Integer = R.S To R.E - 1
                    R.Doc.Chars(i).Color = value
                Next
            End Set
        End Property
    End Class

    Public Class Characters
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Private ReadOnly Property Count As Integer
            Get
                Return R.E - R.S
            End Get
        End Property
        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                If Index < 1 OrElse Index > Count Then Throw New ArgumentOutOfRangeException("Index", "The requested member of the collection does not exist.")
                Return New Range(R.Doc, R.S + Index - 1, R.S + Index)
            End Get
        End Property
    End Class

    Public Class Paragraph
        Private ReadOnly Mark As Ch
        Friend Sub New(mark As Ch)
            Me.Mark = mark
        End Sub
        ''' <summary>-1 (True) or 0, kept on the paragraph's mark.</summary>
        Public Property PageBreakBefore As Integer
            Get
                Return If(Mark.PageBreak, -1, 0)
            End Get
            Set(value As Integer)
                Mark.PageBreak = (value <> 0)
            End Set
        End Property
    End Class

    Public Class Paragraphs
        Private ReadOnly R As Range
        Friend Sub New(r As Range)
            Me.R = r
        End Sub
        Default Public ReadOnly Property Item(Index As Integer) As Paragraph
            Get
                Dim m As Ch = R.Doc.ParagraphAt(R.S)
                For k As Integer = 2 To Index
                    R.Doc.EnsureIndex()
                    m = R.Doc.ParagraphAt(m.Pos + 1)
                Next
                If m Is Nothing OrElse Index < 1 Then Throw New ArgumentOutOfRangeException("Index", "The requested member of the collection does not exist.")
                Return New Paragraph(m)
            End Get
        End Property
    End Class

    Public Class Selection
        Private ReadOnly Doc As Document
        Private ReadOnly R As Range
        Private Mode As Integer ' 0 plain, 1 whole rows, 2 whole columns
        Private ModeTable As Ch
        Private A As Integer, B As Integer

        Friend Sub New(d As Document)
            Doc = d
            R = New Range(d, 0, 0)
        End Sub

        Friend ReadOnly Property Range As Range
            Get
                Return New Range(Doc, R.S, R.E)
            End Get
        End Property

        Public Sub SetRange(Start As Integer, [End] As Integer)
            R.S = Doc.Clamp(Start)
            R.E = Math.Max(R.S, Doc.Clamp([End]))
            Mode = 0
        End Sub

        ''' <summary>The innermost table holding both ends of the selection.</summary>
        Private Function SpanTable(ByRef a As Integer, ByRef b As Integer, cols As Boolean) As TableInfo
            Dim t As TableInfo = Nothing, r0 As Integer, c0 As Integer
            Dim last As Integer = Math.Max(R.S, R.E - 1)
            If Not Doc.CellAt(R.S, t, r0, c0) Then Throw New InvalidOperationException("The selection is not in a table.")
            While t IsNot Nothing AndAlso last >= t.E.Pos
                t = t.Parent
            End While
            If t Is Nothing Then Throw New InvalidOperationException("The selection is not in one table.")
            Dim ra As Integer, ca As Integer, rb As Integer, cb As Integer
            Locate(t, R.S, ra, ca)
            Locate(t, last, rb, cb)
            a = If(cols, ca, ra)
            b = Math.Max(a, If(cols, cb, rb))
            Return t
        End Function

        ''' <summary>Row and column of table t at position p (a row's end mark counts as its last cell).</summary>
        Private Shared Sub Locate(t As TableInfo, p As Integer, ByRef row As Integer, ByRef col As Integer)
            row = 0 : col = 0
            For ri As Integer = 0 To t.Rows.Count - 1
                If p < t.RowStart(ri) OrElse p > t.Rows(ri).REnd.Pos Then Continue For
                row = ri
                col = Math.Max(0, t.Rows(ri).Cells.Count - 1)
                For ci As Integer = 0 To t.Rows(ri).Cells.Count - 1
                    If p <= t.Rows(ri).Cells(ci).Pos Then
                        col = ci
                        Exit For
                    End If
                Next
                Return
            Next
        End Sub

        Public Sub SelectRow()
            Dim t As TableInfo = SpanTable(A, B, False)
            ModeTable = t.T
            R.S = t.RowStart(A)
            R.E = t.Rows(B).REnd.Pos + 1
            Mode = 1
        End Sub

        Public Sub SelectColumn()
            Dim t As TableInfo = SpanTable(A, B, True)
            ModeTable = t.T
            R.S = t.CellStart(0, A)
            R.E = t.Rows(t.Rows.Count - 1).Cells(Math.Min(B, t.Rows(t.Rows.Count - 1).Cells.Count - 1)).Pos + 1
            Mode = 2
        End Sub

        Public Sub Copy()
            Doc.EnsureIndex()
            If Mode = 0 OrElse ModeTable.Dead Then
                Doc.CopyPlain(R.S, R.E)
                Return
            End If
            Dim t As TableInfo = ModeTable.Info
            If Mode = 1 Then
                WordClipboard.Kind = 1
                WordClipboard.Items = Doc.CloneSlice(t.RowStart(A), t.Rows(B).REnd.Pos + 1)
            Else
                WordClipboard.Kind = 2
                WordClipboard.Cols = New List(Of List(Of Ch))
                For ri As Integer = 0 To t.Rows.Count - 1
                    Dim cells As List(Of Ch) = t.Rows(ri).Cells
                    If A >= cells.Count Then Continue For
                    WordClipboard.Cols.Add(Doc.CloneSlice(t.CellStart(ri, A), cells(Math.Min(B, cells.Count - 1)).Pos + 1))
                Next
            End If
        End Sub

        ''' <summary>Pastes at the selection; the selection then sits after what was pasted.</summary>
        Public Sub Paste()
            Dim e2 As Integer
            Doc.PasteAt(R.S, R.E, e2)
            R.S = e2
            R.E = e2
            Mode = 0
        End Sub

        Public Sub InsertRowsBelow(Optional NumRows As Object = Nothing)
            Dim t As TableInfo = Nothing, rr As Integer, c As Integer
            If Not Doc.CellAt(R.S, t, rr, c) Then Throw New InvalidOperationException("The selection is not in a table.")
            Dim n As Integer = If(Given(NumRows), CInt(NumRows), 1)
            Dim p As Integer = Doc.InsertRowsBelow(t, rr, n)
            Dim tStart As Ch = t.T
            Doc.EnsureIndex()
            R.S = p
            R.E = tStart.Info.Rows(rr + n).REnd.Pos + 1
            Mode = 0
        End Sub

        Public Sub InsertColumnsRight()
            Dim t As TableInfo = Nothing, rr As Integer, c As Integer
            If Not Doc.CellAt(R.S, t, rr, c) Then Throw New InvalidOperationException("The selection is not in a table.")
            Dim tStart As Ch = t.T
            ' This always inserts one column, to the right of the cell holding the selection's
            ' start. Word inserts as many columns as the selection spans.
            Doc.InsertColumnRight(t, c)
            Doc.EnsureIndex()
            t = tStart.Info
            R.S = t.CellStart(0, c + 1)
            R.E = t.Rows(0).Cells(c + 1).Pos + 1
            Mode = 0
        End Sub
    End Class

    Public Class Tables
        Inherits WordCollection(Of Table)
        Private ReadOnly Doc As Document
        Private ReadOnly R As Range
        Private ReadOnly Parent As Table

        Friend Sub New(d As Document, r As Range, parent As Table)
            Doc = d
            Me.R = r
            Me.Parent = parent
        End Sub

        Friend Overrides Function List() As List(Of Table)
            Doc.EnsureIndex()
            Dim src As List(Of TableInfo)
            If Parent IsNot Nothing Then
                src = Parent.Info.Children
            ElseIf R Is Nothing Then
                src = Doc.TopTables
            Else
                src = Doc.AllTables.FindAll(Function(t) t.T.Pos >= R.S AndAlso t.T.Pos < R.E AndAlso
                    (t.Parent Is Nothing OrElse t.Parent.T.Pos < R.S OrElse t.Parent.T.Pos >= R.E))
                ' A range inside a table lists that table (the innermost) first.
                Dim around As TableInfo = Doc.AllTables.FindLast(Function(t) t.T.Pos < R.S AndAlso R.E <= t.E.Pos + 1)
                If around IsNot Nothing Then src.Insert(0, around)
            End If
            Return src.ConvertAll(Function(t) New Table(Doc, t.T))
        End Function

    End Class

    Public Class Table
        Friend ReadOnly Doc As Document
        Friend ReadOnly T As Ch

        Friend Sub New(d As Document, t As Ch)
            Doc = d
            Me.T = t
        End Sub

        Friend Function Info() As TableInfo
            Doc.EnsureIndex()
            If T.Dead Then Throw New InvalidOperationException("The table has been deleted.")
            Return T.Info
        End Function

        Public ReadOnly Property Range As Range
            Get
                Dim t As TableInfo = Info()
                Return New Range(Doc, t.T.Pos, t.E.Pos + 1)
            End Get
        End Property

        Public ReadOnly Property Rows As Rows
            Get
                Return New Rows(Me)
            End Get
        End Property

        Public ReadOnly Property Columns As Columns
            Get
                Return New Columns(Me)
            End Get
        End Property

        Public ReadOnly Property Tables As Tables
            Get
                Return New Tables(Doc, Nothing, Me)
            End Get
        End Property

        Public Function Cell(Row As Integer, Column As Integer) As Cell
            Dim t As TableInfo = Info()
            If Row < 1 OrElse Row > t.Rows.Count OrElse Column < 1 OrElse Column > t.Rows(Row - 1).Cells.Count Then
                Throw New ArgumentOutOfRangeException("Row", "The requested member of the collection does not exist.")
            End If
            Return New Cell(Doc, t.Rows(Row - 1).Cells(Column - 1))
        End Function

        Public Sub Delete()
            Doc.DeleteTable(Info())
        End Sub
    End Class

    Public Class Rows
        Inherits WordCollection(Of Row)
        Private ReadOnly Tbl As Table
        Friend Sub New(t As Table)
            Tbl = t
        End Sub
        Friend Overrides Function List() As List(Of Row)
            Return Tbl.Info().Rows.ConvertAll(Function(r) New Row(Tbl, r.REnd))
        End Function
    End Class

    Public Class Row
        Private ReadOnly Tbl As Table
        Private ReadOnly REnd As Ch
        Friend Sub New(t As Table, rEnd As Ch)
            Tbl = t
            Me.REnd = rEnd
        End Sub
        Private Function Index() As Integer
            Dim t As TableInfo = Tbl.Info()
            If REnd.Dead Then Throw New InvalidOperationException("The row has been deleted.")
            Return t.Rows.FindIndex(Function(x) x.REnd Is REnd)
        End Function
        Public ReadOnly Property Range As Range
            Get
                Dim i As Integer = Index()
                Return New Range(Tbl.Doc, Tbl.Info().RowStart(i), REnd.Pos + 1)
            End Get
        End Property
        Public Sub Delete()
            Dim i As Integer = Index()
            Tbl.Doc.DeleteRow(Tbl.Info(), i)
        End Sub
    End Class

    Public Class Columns
        Inherits WordCollection(Of Column)
        Private ReadOnly Tbl As Table
        Friend Sub New(t As Table)
            Tbl = t
        End Sub
        Friend Overrides Function List() As List(Of Column)
            Dim l As New List(Of Column)
            For i As Integer = 1 To Tbl.Info().ColumnCount()
                l.Add(New Column(Tbl, i))
            Next
            Return l
        End Function
    End Class

    Public Class Column
        Private ReadOnly Tbl As Table
        Private ReadOnly Index As Integer
        Friend Sub New(t As Table, i As Integer)
            Tbl = t
            Index = i
        End Sub
        Public Sub Delete()
            Tbl.Doc.DeleteColumn(Tbl.Info(), Index - 1)
        End Sub
    End Class

    Public Class Cell
        Private ReadOnly Doc As Document
        Private ReadOnly C As Ch

        Friend Sub New(d As Document, c As Ch)
            Doc = d
            Me.C = c
        End Sub

        Private Function Info() As TableInfo
            Doc.EnsureIndex()
            If C.Dead Then Throw New InvalidOperationException("The cell has been deleted.")
            Return C.Info
        End Function

        Private ReadOnly Property P As CellProps
            Get
                If C.Obj Is Nothing Then C.Obj = New CellProps
                Return CType(C.Obj, CellProps)
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Doc, Info().CellStart(C.RowIdx, C.ColIdx), C.Pos + 1)
            End Get
        End Property

        Public Property Width As Single
            Get
                Return P.Width
            End Get
            Set(value As Single)
                P.Width = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return P.Height
            End Get
            Set(value As Single)
                P.Height = value
            End Set
        End Property

        Public Property LeftPadding As Single
            Get
                Return P.LeftPadding
            End Get
            Set(value As Single)
                P.LeftPadding = value
            End Set
        End Property

        Public Property RightPadding As Single
            Get
                Return P.RightPadding
            End Get
            Set(value As Single)
                P.RightPadding = value
            End Set
        End Property

        Public Property TopPadding As Single
            Get
                Return P.TopPadding
            End Get
            Set(value As Single)
                P.TopPadding = value
            End Set
        End Property

        Public Property BottomPadding As Single
            Get
                Return P.BottomPadding
            End Get
            Set(value As Single)
                P.BottomPadding = value
            End Set
        End Property

        Public Sub [Select]()
            Dim r As Range = Range
            Doc.Sel.SetRange(r.S, r.E)
        End Sub

        Public Sub Delete(Optional ShiftCells As Object = Nothing)
            Dim t As TableInfo = Info()
            Select Case If(Given(ShiftCells), CInt(ShiftCells), 0)
                Case WdDeleteCells.wdDeleteCellsEntireRow
                    Doc.DeleteRow(t, C.RowIdx)
                Case WdDeleteCells.wdDeleteCellsEntireColumn
                    Doc.DeleteColumn(t, C.ColIdx)
                Case Else
                    Doc.DeleteCell(t, C.RowIdx, C.ColIdx)
            End Select
        End Sub
    End Class

    Public Class Bookmark
        Private ReadOnly Doc As Document
        Friend ReadOnly R As Range
        Private ReadOnly mName As String

        Friend Sub New(d As Document, name As String, s As Integer, e As Integer)
            Doc = d
            mName = name
            R = New Range(d, s, e)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Return New Range(Doc, R.S, R.E)
            End Get
        End Property

        Public Property Start As Integer
            Get
                Return R.Start
            End Get
            Set(value As Integer)
                R.Start = value
            End Set
        End Property

        Public Property [End] As Integer
            Get
                Return R.End
            End Get
            Set(value As Integer)
                R.End = value
            End Set
        End Property

        Public Sub Delete()
            Doc.Marks.Remove(Me)
        End Sub
    End Class

    ''' <summary>A document's bookmarks in name order, or a range's in position order.</summary>
    Public Class Bookmarks
        Private ReadOnly Doc As Document
        Private ReadOnly R As Range

        Friend Sub New(d As Document, r As Range)
            Doc = d
            Me.R = r
        End Sub

        Private Function List() As List(Of Bookmark)
            Dim l As List(Of Bookmark)
            If R Is Nothing Then
                l = New List(Of Bookmark)(Doc.Marks)
                l.Sort(Function(x, y) String.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase))
            Else
                l = Doc.Marks.FindAll(Function(b) b.R.S >= R.S AndAlso b.R.E <= R.E)
                l.Sort(Function(x, y) x.R.S.CompareTo(y.R.S))
            End If
            Return l
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List().Count
            End Get
        End Property

        Public Function Exists(Name As String) As Boolean
            Return List().Exists(Function(b) String.Equals(b.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Bookmark
            Get
                Return ByNameOrNumber(List(), Index, Function(b) b.Name)
            End Get
        End Property

        ''' <summary>Adds the bookmark, moving it if the name exists; no range means the selection.</summary>
        Public Function Add(Name As String, Optional Range As Object = Nothing) As Bookmark
            Dim r As Range = If(Given(Range), CType(Range, Range), Doc.Sel.Range)
            Doc.Marks.RemoveAll(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
            ' Any name is accepted here. Word raises an error for a bookmark name that does not
            ' start with a letter, holds characters other than letters, digits and underscores, or
            ' is longer than 40 characters.
            Dim b As New Bookmark(Doc, Name, r.S, r.E)
            Doc.Marks.Add(b)
            Return b
        End Function

    End Class

    Public Class Variable
        Friend ReadOnly Name As String
        Public Property Value As String

        Friend Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    Public Class Variables
        Private ReadOnly Doc As Document

        Friend Sub New(d As Document)
            Doc = d
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Doc.Vars.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Variable
            Get
                Return ByNameOrNumber(Doc.Vars, Index, Function(v) v.Name)
            End Get
        End Property

        Public Function Add(Name As String, Optional Value As Object = Nothing) As Variable
            ' An existing name, in any case, has its value replaced. Word's Variables.Add raises
            ' an error when the name already exists.
            Dim v As Variable = Doc.Vars.Find(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
            If v Is Nothing Then
                v = New Variable(Name, "")
                Doc.Vars.Add(v)
            End If
            v.Value = If(Given(Value), CStr(Value), "")
            Return v
        End Function
    End Class

    Public Class Field
        Private ReadOnly Doc As Document
        Private ReadOnly B As Ch

        Friend Sub New(d As Document, b As Ch)
            Doc = d
            Me.B = b
        End Sub

        Private Sub Check()
            Doc.EnsureIndex()
            If B.Dead OrElse B.Match Is Nothing Then Throw New InvalidOperationException("The field has been deleted.")
        End Sub

        Public ReadOnly Property Code As Range
            Get
                Check()
                Return New Range(Doc, B.Pos + 1, If(B.Sep, B.Match).Pos)
            End Get
        End Property

        Public ReadOnly Property Result As Range
            Get
                Check()
                If B.Sep Is Nothing Then Return New Range(Doc, B.Match.Pos, B.Match.Pos)
                Return New Range(Doc, B.Sep.Pos + 1, B.Match.Pos)
            End Get
        End Property

        Public ReadOnly Property Type As WdFieldType
            Get
                Dim w As List(Of String) = FieldCode.Words(Code.Text)
                If w.Count = 0 Then Return WdFieldType.wdFieldEmpty
                Select Case w(0).ToUpperInvariant()
                    Case "QUOTE" : Return WdFieldType.wdFieldQuote
                    Case "MERGEFIELD" : Return WdFieldType.wdFieldMergeField
                    Case "DOCVARIABLE" : Return WdFieldType.wdFieldDocVariable
                End Select
                Return WdFieldType.wdFieldEmpty
            End Get
        End Property

        ''' <summary>QUOTE shows its text, DOCVARIABLE its variable, both through any \# or \@
        ''' switch; other fields keep their result.</summary>
        Public Function Update() As Boolean
            Dim v As String = FieldCode.Evaluate(Doc, Code.Text)
            If v IsNot Nothing Then
                Check()
                If B.Sep Is Nothing Then
                    Doc.InsertItems(B.Match.Pos, New List(Of Ch) From {New Ch(ChKind.FieldSep, ChrW(0), B.Color)})
                End If
                Result.Text = v
            End If
            ' This returns True even when no new result was worked out. Word's Update returns
            ' False when updating the field fails.
            Return True
        End Function

        ''' <summary>Replaces the field with its result as plain text.</summary>
        Public Sub Unlink()
            Check()
            Dim b0 As Integer = B.Pos, s0 As Integer = If(B.Sep, B.Match).Pos
            Doc.DeleteAt(B.Match.Pos, 1)
            Doc.DeleteAt(b0, s0 - b0 + 1)
        End Sub
    End Class

    Public Class Fields
        Inherits WordCollection(Of Field)
        Private ReadOnly R As Range

        Friend Sub New(r As Range)
            Me.R = r
        End Sub

        Friend Overrides Function List() As List(Of Field)
            Dim d As Document = R.Doc, l As New List(Of Field)
            d.EnsureIndex()
            For i As Integer = R.S To R.E - 1
                If d.Chars(i).Kind = ChKind.FieldBegin AndAlso d.Chars(i).Match IsNot Nothing Then l.Add(New Field(d, d.Chars(i)))
            Next
            Return l
        End Function

        Public Function Update() As Integer
            For Each f In List()
                f.Update()
            Next
            ' This always returns 0. Word's Fields.Update gives the index of the first field that
            ' failed to update, and 0 only when none did.
            Return 0
        End Function
    End Class

    Friend Module FieldCode
        ''' <summary>The words of a field code; quotes are removed from quoted words.</summary>
        Friend Function Words(code As String) As List(Of String)
            Dim l As New List(Of String), i As Integer = 0
            While i < code.Length
                If Char.IsWhiteSpace(code(i)) Then
                    i += 1
                ElseIf code(i) = """"c Then
                    Dim j As Integer = code.IndexOf(""""c, i + 1)
                    If j < 0 Then j = code.Length
                    l.Add(code.Substring(i + 1, j - i - 1))
                    i = j + 1
                Else
                    Dim j As Integer = i
                    While j < code.Length AndAlso Not Char.IsWhiteSpace(code(j))
                        j += 1
                    End While
                    l.Add(code.Substring(i, j - i))
                    i = j
                End If
            End While
            Return l
        End Function

        ''' <summary>The new result of a QUOTE or DOCVARIABLE field, Nothing for other fields.</summary>
        Friend Function Evaluate(d As Document, code As String) As String
            Dim w As List(Of String) = Words(code)
            If w.Count = 0 Then Return Nothing
            Dim v As String
            Select Case w(0).ToUpperInvariant()
                Case "QUOTE"
                    v = If(w.Count > 1, w(1), "")
                Case "DOCVARIABLE"
                    Dim x As Variable = If(w.Count > 1, d.Vars.Find(Function(y) String.Equals(y.Name, w(1), StringComparison.OrdinalIgnoreCase)), Nothing)
                    ' A missing variable gives an empty result; Word shows an error text as the
                    ' field's result instead.
                    v = If(x Is Nothing, "", x.Value)
                Case Else
                    Return Nothing
            End Select
            ' Only \# and \@ are honoured, each taking the next word as its picture. They go
            ' through VB's Format, whose codes are not all Word's: Word's \@ reads a lowercase m
            ' as minutes, while Format reads it as the month unless it follows an hour. Other
            ' switches, such as \*, are ignored.
            For i As Integer = 2 To w.Count - 2
                If w(i) = "\#" AndAlso IsNumeric(v) Then
                    v = Microsoft.VisualBasic.Format(CDbl(v), w(i + 1))
                ElseIf w(i) = "\@" AndAlso IsDate(v) Then
                    v = Microsoft.VisualBasic.Format(CDate(v), w(i + 1))
                End If
            Next
            Return v
        End Function
    End Module

    Public Class InlineShapes
        Inherits WordCollection(Of InlineShape)
        Private ReadOnly R As Range

        Friend Sub New(r As Range)
            Me.R = r
        End Sub

        Friend Overrides Function List() As List(Of InlineShape)
            Dim l As New List(Of InlineShape)
            For i As Integer = R.S To R.E - 1
                If R.Doc.Chars(i).Kind = ChKind.Picture Then l.Add(CType(R.Doc.Chars(i).Obj, InlineShape))
            Next
            Return l
        End Function

        ''' <summary>Puts the picture at the range, replacing its content (at the start of the
        ''' document when no range is given).</summary>
        Public Function AddPicture(FileName As String, Optional LinkToFile As Object = Nothing, Optional SaveWithDocument As Object = Nothing,
                                   Optional Range As Object = Nothing) As InlineShape
            Dim d As Document = R.Doc
            ' LinkToFile and SaveWithDocument are ignored, so only the file name and its size are
            ' kept and no link is ever made, unlike Word.
            Dim at As Range = If(Given(Range), CType(Range, Range), d.Range(0, 0))
            Dim c As New Ch(ChKind.Picture)
            Dim s As New InlineShape(d, c, FileName)
            c.Obj = s
            d.PutItem(at.S, at.E, c)
            Return s
        End Function
    End Class

    ''' <summary>A picture or a chart in the text: a file name and a size in points.</summary>
    Public Class InlineShape
        Friend Doc As Document
        Friend C As Ch
        Friend FileName As String = ""
        Private mWidth As Single, mHeight As Single
        Public Property LockAspectRatio As MsoTriState = MsoTriState.msoFalse
        Friend ChartObj As Chart

        Friend Sub New(d As Document, c As Ch, file As String)
            Doc = d
            Me.C = c
            If file <> "" Then
                FileName = file
                PictureSize.Read(file, mWidth, mHeight)
            End If
        End Sub

        Friend Function Clone(d As Document, c As Ch) As InlineShape
            Dim n As New InlineShape(d, c, "")
            n.FileName = FileName : n.mWidth = mWidth : n.mHeight = mHeight : n.LockAspectRatio = LockAspectRatio
            If ChartObj IsNot Nothing Then n.ChartObj = ChartObj.Clone()
            Return n
        End Function

        Public Property Width As Single
            Get
                Return mWidth
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso mWidth > 0 Then mHeight = mHeight * value / mWidth
                mWidth = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return mHeight
            End Get
            Set(value As Single)
                If LockAspectRatio = MsoTriState.msoTrue AndAlso mHeight > 0 Then mWidth = mWidth * value / mHeight
                mHeight = value
            End Set
        End Property

        Public ReadOnly Property HasChart As Boolean
            Get
                Return ChartObj IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Chart As Chart
            Get
                Return ChartObj
            End Get
        End Property

        Public ReadOnly Property Range As Range
            Get
                Doc.EnsureIndex()
                Return New Range(Doc, C.Pos, C.Pos + 1)
            End Get
        End Property
    End Class

    Public Class Shapes
        Private ReadOnly Doc As Document

        Friend Sub New(d As Document)
            Doc = d
        End Sub

        ''' <summary>A floating picture anchored at the start of Anchor (of the document when none).</summary>
        Public Function AddPicture(FileName As String, Optional LinkToFile As Object = Nothing, Optional SaveWithDocument As Object = Nothing,
                                   Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional Width As Object = Nothing,
                                   Optional Height As Object = Nothing, Optional Anchor As Object = Nothing) As Shape
            Dim at As Integer = If(Given(Anchor), CType(Anchor, Range).S, 0)
            Dim c As New Ch(ChKind.Shape)
            Dim s As New Shape(Doc, c, FileName)
            c.Obj = s
            If Given(Width) Then s.Width = CSng(Width)
            If Given(Height) Then s.Height = CSng(Height)
            Doc.PutItem(at, at, c)
            Return s
        End Function
    End Class

    ''' <summary>A floating picture: file, size, wrap type; anchored where it sits in the text
    ''' (Left and Top are not kept).</summary>
    Public Class Shape
        Inherits InlineShape
        Public ReadOnly Property WrapFormat As New WrapFormat

        Friend Sub New(d As Document, c As Ch, file As String)
            MyBase.New(d, c, file)
        End Sub

        Friend Shadows Function Clone(d As Document, c As Ch) As Shape
            Dim n As New Shape(d, c, "")
            n.FileName = FileName : n.Width = Width : n.Height = Height : n.LockAspectRatio = LockAspectRatio
            n.WrapFormat.Type = WrapFormat.Type
            Return n
        End Function
    End Class

    Public Class WrapFormat
        Public Property Type As WdWrapType = WdWrapType.wdWrapSquare
    End Class

    ''' <summary>Word's OLE object wrapper; only ExecuteChart (never called) uses it.</summary>
    Public Interface OLEFormat
        ReadOnly Property ProgID As String
        Sub Activate()
        ReadOnly Property [Object] As Object
    End Interface

    ''' <summary>A chart whose data is one worksheet of cells kept with the document.</summary>
    Public Class Chart
        Friend Sheet As New Excel.Worksheet()

        Friend Function Clone() As Chart
            Dim n As New Chart()
            n.Sheet = Sheet.Clone()
            Return n
        End Function

        Public ReadOnly Property ChartData As ChartData
            Get
                Return New ChartData(Me)
            End Get
        End Property

        ''' <summary>Draws nothing: there is no rendering here.</summary>
        Public Sub Refresh()
        End Sub
    End Class

    Public Class ChartData
        Private ReadOnly Owner As Chart

        Friend Sub New(c As Chart)
            Owner = c
        End Sub

        ''' <summary>
        ''' An empty body. In Word, Activate opens the chart's data in Excel and must come before
        ''' Workbook is read; here Workbook works without it.
        ''' </summary>
        Public Sub Activate()
        End Sub

        ''' <summary>An Excel.Workbook whose only worksheet is the chart's data.</summary>
        Public ReadOnly Property Workbook As Object
            Get
                Return New Excel.Workbook(Owner.Sheet)
            End Get
        End Property
    End Class

    ''' <summary>Reads a picture's size in points (at 96 dpi) from a PNG, GIF, BMP or JPEG header;
    ''' other files get 100 x 100. A missing local file fails as in Word.</summary>
    Friend Module PictureSize
        Friend Sub Read(file As String, ByRef w As Single, ByRef h As Single)
            w = 100 : h = 100
            ' A web or FTP address is not fetched and keeps the 100 x 100 default, whereas Word
            ' downloads the picture to size it.
            If file Like "http*://*" OrElse file Like "ftp://*" Then Return
            Dim b() As Byte = IO.File.ReadAllBytes(file)
            Dim px As Integer = 0, py As Integer = 0
            If b.Length > 24 AndAlso b(0) = &H89 AndAlso b(1) = &H50 Then
                px = BE(b, 16) : py = BE(b, 20)
            ElseIf b.Length > 10 AndAlso b(0) = &H47 AndAlso b(1) = &H49 Then
                px = b(6) + 256 * b(7) : py = b(8) + 256 * b(9)
            ElseIf b.Length > 26 AndAlso b(0) = &H42 AndAlso b(1) = &H4D Then
                px = BitConverter.ToInt32(b, 18) : py = Math.Abs(BitConverter.ToInt32(b, 22))
            ElseIf b.Length > 4 AndAlso b(0) = &HFF AndAlso b(1) = &HD8 Then
                Dim i As Integer = 2
                While i + 9 < b.Length AndAlso b(i) = &HFF
                    Dim m As Integer = b(i + 1), n As Integer = b(i + 2) * 256 + b(i + 3)
                    If m >= &HC0 AndAlso m <= &HCF AndAlso m <> &HC4 AndAlso m <> &HC8 AndAlso m <> &HCC Then
                        py = b(i + 5) * 256 + b(i + 6) : px = b(i + 7) * 256 + b(i + 8)
                        Exit While
                    End If
                    i += 2 + n
                End While
            End If
            ' Pixels are taken at 96 dpi, 0.75 point each, so a 640 x 480 image becomes 480 x 360
            ' points. Word instead uses the resolution stored in the file where there is one.
            If px > 0 AndAlso py > 0 Then w = px * 0.75F : h = py * 0.75F
        End Sub

        Private Function BE(b() As Byte, i As Integer) As Integer
            Return (CInt(b(i)) << 24) Or (CInt(b(i + 1)) << 16) Or (CInt(b(i + 2)) << 8) Or b(i + 3)
        End Function
    End Module

End Namespace
