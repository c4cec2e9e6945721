' Stand-in for Microsoft Word (Microsoft Office, the host program, is not to be had here): the
' document core. A document is one flat list of characters (Ch). Besides plain characters
' (Chr(13) is a paragraph mark) the list holds markers that take one position each, as Word's
' own story does: table start/end, cell end and row end (both read as Chr(13) & Chr(7)), field
' begin/separator/end, inline shapes (pictures and charts, read as Chr(1)) and floating shapes
' (read as nothing). Table structure is derived from the markers. Every Range (and so every
' bookmark and the selection) is registered and shifted on each insert and delete.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Word

    Friend Enum ChKind As Byte
        Text
        TableStart
        CellEnd
        RowEnd
        TableEnd
        FieldBegin
        FieldSep
        FieldEnd
        Picture
        Shape
    End Enum

    Friend Class CellProps
        Friend Width As Single = 100, Height As Single = 20
        Friend LeftPadding As Single = 5.4F, RightPadding As Single = 5.4F, TopPadding As Single, BottomPadding As Single
        Friend Function Clone() As CellProps
            Return CType(MemberwiseClone(), CellProps)
        End Function
    End Class

    Friend Class TableInfo
        Friend T As Ch, E As Ch
        Friend Rows As New List(Of RowInfo)
        Friend Parent As TableInfo
        Friend Children As New List(Of TableInfo)
        Friend Depth As Integer
        Friend Function RowStart(r As Integer) As Integer ' r 0-based
            If r = 0 Then Return T.Pos + 1
            Return Rows(r - 1).REnd.Pos + 1
        End Function
        Friend Function CellStart(r As Integer, c As Integer) As Integer ' 0-based
            If c = 0 Then Return RowStart(r)
            Return Rows(r).Cells(c - 1).Pos + 1
        End Function
        Friend Function ColumnCount() As Integer
            Dim n As Integer = 0
            For Each r In Rows
                n = Math.Max(n, r.Cells.Count)
            Next
            Return n
        End Function
    End Class

    Friend Class RowInfo
        Friend Cells As New List(Of Ch)
        Friend REnd As Ch
    End Class

    Friend Class Ch
        Friend Const AutoColor As Integer = -16777216
        Friend Kind As ChKind
        Friend C As Char
        Friend Color As Integer = AutoColor
        Friend PageBreak As Boolean
        Friend Obj As Object ' CellProps on a cell end, InlineShape on a picture, Shape on a shape
        ' Index data, valid after Document.EnsureIndex:
        Friend Pos As Integer
        Friend Dead As Boolean
        Friend Owner As Ch ' cell/row/table end: the table start; separator/end: the field begin
        Friend Info As TableInfo ' table start and cell end: the table
        Friend Sep As Ch, Match As Ch ' field begin: separator and end
        Friend RowIdx As Integer, ColIdx As Integer ' cell end, 0-based

        Friend Sub New(k As ChKind, Optional c As Char = ChrW(0), Optional color As Integer = AutoColor)
            Kind = k
            Me.C = c
            Me.Color = color
        End Sub

        Friend Function IsMark() As Boolean
            Return (Kind = ChKind.Text AndAlso C = vbCr) OrElse Kind = ChKind.CellEnd OrElse Kind = ChKind.RowEnd
        End Function

        Friend Function Clone(doc As Document) As Ch
            Dim n As New Ch(Kind, C, Color)
            n.PageBreak = PageBreak
            If TypeOf Obj Is CellProps Then n.Obj = CType(Obj, CellProps).Clone()
            If TypeOf Obj Is Shape Then
                n.Obj = CType(Obj, Shape).Clone(doc, n)
            ElseIf TypeOf Obj Is InlineShape Then
                n.Obj = CType(Obj, InlineShape).Clone(doc, n)
            End If
            Return n
        End Function
    End Class

    ''' <summary>What Copy put aside: plain content, whole rows, or columns (one slice per row).</summary>
    Friend Module WordClipboard
        Friend Kind As Integer ' 0 plain, 1 rows, 2 columns
        Friend Items As New List(Of Ch)
        Friend Cols As New List(Of List(Of Ch))
    End Module

    Partial Public Class Document
        Friend Chars As New List(Of Ch)
        Friend Version As Integer = 1
        Private IndexVersion As Integer
        Private PosDirty As Integer = Integer.MaxValue ' plain-text edits only move positions from here on
        Private Live As New List(Of WeakReference)
        Private LiveLimit As Integer = 256
        Friend Marks As New List(Of Bookmark)
        Friend TopTables As New List(Of TableInfo)
        Friend AllTables As New List(Of TableInfo)
        Friend Sel As Selection
        Friend Vars As New List(Of Variable)

        Friend Sub Track(r As Range)
            Live.Add(New WeakReference(r))
            If Live.Count > LiveLimit Then
                Live.RemoveAll(Function(w) Not w.IsAlive)
                LiveLimit = Math.Max(256, Live.Count * 2)
            End If
        End Sub

        Friend Function Clamp(p As Integer) As Integer
            Return Math.Max(0, Math.Min(p, Chars.Count))
        End Function

        ''' <summary>Recomputes positions, table structure and field pairs after an edit.</summary>
        Friend Sub EnsureIndex()
            If IndexVersion = Version Then
                For i As Integer = PosDirty To Chars.Count - 1
                    Chars(i).Pos = i
                Next
                PosDirty = Integer.MaxValue
                Return
            End If
            IndexVersion = Version
            PosDirty = Integer.MaxValue
            TopTables.Clear()
            AllTables.Clear()
            Dim tabs As New Stack(Of TableInfo), cur As New Dictionary(Of TableInfo, RowInfo)
            Dim flds As New Stack(Of Ch)
            For i As Integer = 0 To Chars.Count - 1
                Dim c As Ch = Chars(i)
                c.Pos = i
                Select Case c.Kind
                    Case ChKind.TableStart
                        Dim t As New TableInfo With {.T = c}
                        c.Info = t
                        If tabs.Count > 0 Then
                            t.Parent = tabs.Peek() : t.Depth = t.Parent.Depth + 1 : t.Parent.Children.Add(t)
                        Else
                            TopTables.Add(t)
                        End If
                        AllTables.Add(t)
                        tabs.Push(t)
                        cur(t) = New RowInfo
                    Case ChKind.CellEnd, ChKind.RowEnd, ChKind.TableEnd
                        If tabs.Count = 0 Then Continue For
                        Dim t As TableInfo = tabs.Peek()
                        c.Owner = t.T
                        c.Info = t
                        If c.Kind = ChKind.CellEnd Then
                            c.RowIdx = t.Rows.Count : c.ColIdx = cur(t).Cells.Count
                            cur(t).Cells.Add(c)
                        ElseIf c.Kind = ChKind.RowEnd Then
                            cur(t).REnd = c : t.Rows.Add(cur(t)) : cur(t) = New RowInfo
                        Else
                            t.E = c : t.T.Match = c
                            tabs.Pop()
                        End If
                    Case ChKind.FieldBegin
                        c.Sep = Nothing : c.Match = Nothing
                        flds.Push(c)
                    Case ChKind.FieldSep
                        If flds.Count > 0 Then c.Owner = flds.Peek() : flds.Peek().Sep = c
                    Case ChKind.FieldEnd
                        If flds.Count > 0 Then c.Owner = flds.Peek() : flds.Pop().Match = c
                End Select
            Next
        End Sub

        Friend Sub InsertItems(p As Integer, items As List(Of Ch))
            Dim n As Integer = items.Count
            If n = 0 Then Return
            Chars.InsertRange(p, items)
            Changed(p, items)
            For Each w In Live
                Dim r As Range = CType(w.Target, Range)
                If r Is Nothing Then Continue For
                Dim oldS As Integer = r.S
                If r.S >= p Then r.S += n
                If r.E > p OrElse (r.E = p AndAlso oldS >= p) Then r.E += n
            Next
        End Sub

        ''' <summary>Removes n characters from p; bookmarks wholly inside go too.</summary>
        Friend Sub DeleteAt(p As Integer, n As Integer)
            If n <= 0 Then Return
            For i As Integer = p To p + n - 1
                Chars(i).Dead = True
            Next
            Changed(p, Chars.GetRange(p, n))
            Chars.RemoveRange(p, n)
            Marks.RemoveAll(Function(b) b.R.S >= p AndAlso b.R.E <= p + n AndAlso b.R.E > b.R.S)
            For Each w In Live
                Dim r As Range = CType(w.Target, Range)
                If r Is Nothing Then Continue For
                r.S = Shift(r.S, p, n)
                r.E = Shift(r.E, p, n)
            Next
        End Sub

        Private Sub Changed(p As Integer, items As List(Of Ch))
            For Each c In items
                If c.Kind <> ChKind.Text AndAlso c.Kind <> ChKind.Picture AndAlso c.Kind <> ChKind.Shape Then
                    Version += 1
                    Return
                End If
            Next
            PosDirty = Math.Min(PosDirty, p)
        End Sub

        Private Shared Function Shift(x As Integer, p As Integer, n As Integer) As Integer
            If x >= p + n Then Return x - n
            If x > p Then Return p
            Return x
        End Function

        ''' <summary>True where a character of [s, e) goes with the range: markers only with their
        ''' whole table or field; the document's last paragraph mark only when copying.</summary>
        Private Function Whole(s As Integer, e As Integer, Optional copying As Boolean = False) As Boolean()
            EnsureIndex()
            Dim f(e - s - 1) As Boolean
            For i As Integer = s To e - 1
                Dim c As Ch = Chars(i), ok As Boolean = True
                Select Case c.Kind
                    Case ChKind.TableStart
                        ok = c.Match IsNot Nothing AndAlso c.Match.Pos < e
                    Case ChKind.CellEnd, ChKind.RowEnd, ChKind.TableEnd
                        ok = c.Owner IsNot Nothing AndAlso c.Owner.Pos >= s AndAlso c.Owner.Match IsNot Nothing AndAlso c.Owner.Match.Pos < e
                    Case ChKind.FieldBegin
                        ok = c.Match IsNot Nothing AndAlso c.Match.Pos < e
                    Case ChKind.FieldSep, ChKind.FieldEnd
                        ok = c.Owner IsNot Nothing AndAlso c.Owner.Pos >= s AndAlso c.Owner.Match IsNot Nothing AndAlso c.Owner.Match.Pos < e
                    Case ChKind.Text
                        ok = copying OrElse Not (i = Chars.Count - 1 AndAlso c.C = vbCr)
                End Select
                f(i - s) = ok
            Next
            Return f
        End Function

        ''' <summary>Deletes the content of [s, e), keeping markers of tables and fields that
        ''' reach outside it. Returns how many characters were kept.</summary>
        Friend Function RemoveContent(s As Integer, e As Integer) As Integer
            If e <= s Then Return 0
            Dim f() As Boolean = Whole(s, e), kept As Integer = 0
            Dim i As Integer = e - 1
            While i >= s
                If f(i - s) Then
                    Dim j As Integer = i
                    While j - 1 >= s AndAlso f(j - 1 - s)
                        j -= 1
                    End While
                    DeleteAt(j, i - j + 1)
                    i = j - 1
                Else
                    kept += 1
                    i -= 1
                End If
            End While
            Return kept
        End Function

        Friend Function CloneSlice(s As Integer, e As Integer) As List(Of Ch)
            Dim l As New List(Of Ch)
            For i As Integer = s To e - 1
                l.Add(Chars(i).Clone(Me))
            Next
            Return l
        End Function

        Private Function CloneList(src As List(Of Ch)) As List(Of Ch)
            Dim l As New List(Of Ch)
            For Each c In src
                l.Add(c.Clone(Me))
            Next
            Return l
        End Function

        Friend Function GetText(s As Integer, e As Integer) As String
            Dim sb As New System.Text.StringBuilder
            Dim st As New Stack(Of Boolean) ' True while inside a field code
            For i As Integer = s To Math.Min(e, Chars.Count) - 1
                Dim c As Ch = Chars(i)
                Dim hidden As Boolean = st.Contains(True)
                Select Case c.Kind
                    Case ChKind.Text
                        If Not hidden Then sb.Append(c.C)
                    Case ChKind.CellEnd, ChKind.RowEnd
                        If Not hidden Then sb.Append(vbCr & ChrW(7))
                    Case ChKind.Picture
                        If Not hidden Then sb.Append(ChrW(1))
                    Case ChKind.FieldBegin
                        st.Push(True)
                    Case ChKind.FieldSep
                        If st.Count > 0 Then st.Pop() : st.Push(False)
                    Case ChKind.FieldEnd
                        If st.Count > 0 Then st.Pop()
                End Select
            Next
            Return sb.ToString()
        End Function

        Friend Function TextItems(v As String, color As Integer) As List(Of Ch)
            Dim l As New List(Of Ch)
            For Each ch As Char In If(v, "")
                If ch = ChrW(7) Then Continue For
                l.Add(New Ch(ChKind.Text, ch, color))
            Next
            Return l
        End Function

        ''' <summary>New text takes the colour of the first character it replaces, else of the
        ''' character before it in the same paragraph, else of the mark that follows.</summary>
        Private Function InsertColor(s As Integer, e As Integer) As Integer
            For i As Integer = s To Math.Min(e, Chars.Count) - 1
                If Chars(i).Kind = ChKind.Text OrElse Chars(i).Kind = ChKind.Picture Then Return Chars(i).Color
            Next
            If s > 0 AndAlso s <= Chars.Count AndAlso Chars(s - 1).Kind = ChKind.Text AndAlso Chars(s - 1).C <> vbCr Then Return Chars(s - 1).Color
            If s < Chars.Count Then Return Chars(s).Color
            Return Ch.AutoColor
        End Function

        Friend Sub SetText(r As Range, v As String)
            Dim s As Integer = r.S
            Dim color As Integer = InsertColor(s, r.E)
            Dim kept As Integer = RemoveContent(s, r.E)
            Dim items As List(Of Ch) = TextItems(v, color)
            InsertItems(s, items)
            r.S = s
            r.E = s + items.Count + kept
        End Sub

        ''' <summary>Puts one item (picture or shape) at s, replacing [s, e).</summary>
        Friend Sub PutItem(s As Integer, e As Integer, c As Ch)
            c.Color = InsertColor(s, e)
            RemoveContent(s, e)
            InsertItems(s, New List(Of Ch) From {c})
        End Sub

        Friend Sub CopyPlain(s As Integer, e As Integer)
            Dim f() As Boolean = Whole(s, e, True)
            WordClipboard.Kind = 0
            WordClipboard.Items = New List(Of Ch)
            For i As Integer = s To e - 1
                If f(i - s) Then WordClipboard.Items.Add(Chars(i).Clone(Me))
            Next
        End Sub

        ''' <summary>The innermost table cell holding position p: its table, row and column (0-based).</summary>
        Friend Function CellAt(p As Integer, ByRef t As TableInfo, ByRef r As Integer, ByRef c As Integer) As Boolean
            EnsureIndex()
            t = Nothing
            For Each ti In AllTables
                If p <= ti.T.Pos OrElse ti.E Is Nothing OrElse p >= ti.E.Pos Then Continue For
                If t IsNot Nothing AndAlso ti.Depth <= t.Depth Then Continue For
                For ri As Integer = 0 To ti.Rows.Count - 1
                    For ci As Integer = 0 To ti.Rows(ri).Cells.Count - 1
                        If ti.CellStart(ri, ci) <= p AndAlso p <= ti.Rows(ri).Cells(ci).Pos Then
                            t = ti : r = ri : c = ci
                        End If
                    Next
                Next
            Next
            Return t IsNot Nothing
        End Function

        ''' <summary>Pastes the clipboard at s (replacing [s, e)); returns the pasted span.</summary>
        Friend Function PasteAt(s As Integer, e As Integer, ByRef newEnd As Integer) As Integer
            If e > s Then RemoveContent(s, e)
            Dim t As TableInfo = Nothing, r As Integer, c As Integer
            Dim items As List(Of Ch)
            Select Case WordClipboard.Kind
                Case 1 ' rows go above the row holding s, or at the end of a table ending at s
                    items = CloneList(WordClipboard.Items)
                    If CellAt(s, t, r, c) Then
                        s = t.RowStart(r)
                    ElseIf AllTables.Find(Function(x) x.E IsNot Nothing AndAlso x.E.Pos = s) Is Nothing Then
                        items.Insert(0, New Ch(ChKind.TableStart)) : items.Add(New Ch(ChKind.TableEnd))
                    End If
                Case 2 ' columns go left of the column holding s
                    If CellAt(s, t, r, c) Then
                        Dim pos As New List(Of Integer)
                        For ri As Integer = 0 To t.Rows.Count - 1
                            pos.Add(t.CellStart(ri, Math.Min(c, t.Rows(ri).Cells.Count)))
                        Next
                        For ri As Integer = t.Rows.Count - 1 To 0 Step -1
                            InsertItems(pos(ri), CloneList(WordClipboard.Cols(ri Mod WordClipboard.Cols.Count)))
                        Next
                        newEnd = s
                        Return s
                    End If
                    items = New List(Of Ch) From {New Ch(ChKind.TableStart)}
                    For Each col In WordClipboard.Cols
                        items.AddRange(CloneList(col)) : items.Add(New Ch(ChKind.RowEnd))
                    Next
                    items.Add(New Ch(ChKind.TableEnd))
                Case Else
                    items = CloneList(WordClipboard.Items)
            End Select
            InsertItems(s, items)
            newEnd = s + items.Count
            Return s
        End Function

        Friend Sub DeleteRow(t As TableInfo, r As Integer)
            Dim s As Integer = t.RowStart(r)
            Dim tStart As Ch = t.T
            DeleteAt(s, t.Rows(r).REnd.Pos - s + 1)
            DropIfEmpty(tStart)
        End Sub

        Friend Sub DeleteColumn(t As TableInfo, c As Integer)
            Dim tStart As Ch = t.T
            For r As Integer = t.Rows.Count - 1 To 0 Step -1
                If c < t.Rows(r).Cells.Count Then
                    Dim s As Integer = t.CellStart(r, c)
                    DeleteAt(s, t.Rows(r).Cells(c).Pos - s + 1)
                End If
            Next
            DropIfEmpty(tStart)
        End Sub

        Friend Sub DeleteCell(t As TableInfo, r As Integer, c As Integer)
            Dim s As Integer = t.CellStart(r, c)
            DeleteAt(s, t.Rows(r).Cells(c).Pos - s + 1)
        End Sub

        Private Sub DropIfEmpty(tStart As Ch)
            EnsureIndex()
            If tStart.Dead Then Return
            If tStart.Info.ColumnCount() = 0 Then DeleteTable(tStart.Info)
        End Sub

        Friend Sub DeleteTable(t As TableInfo)
            DeleteAt(t.T.Pos, t.E.Pos - t.T.Pos + 1)
        End Sub

        ''' <summary>Adds n empty rows below row r, each cell like the one above it.</summary>
        Friend Function InsertRowsBelow(t As TableInfo, r As Integer, n As Integer) As Integer
            Dim items As New List(Of Ch)
            For k As Integer = 1 To n
                For Each c In t.Rows(r).Cells
                    Dim nc As Ch = c.Clone(Me) : nc.PageBreak = False
                    items.Add(nc)
                Next
                items.Add(t.Rows(r).REnd.Clone(Me))
            Next
            Dim p As Integer = t.Rows(r).REnd.Pos + 1
            InsertItems(p, items)
            Return p
        End Function

        ''' <summary>Adds an empty column right of column c.</summary>
        Friend Sub InsertColumnRight(t As TableInfo, c As Integer)
            Dim targets As New List(Of Ch)
            For Each row In t.Rows
                targets.Add(row.Cells(Math.Min(c, row.Cells.Count - 1)))
            Next
            For i As Integer = targets.Count - 1 To 0 Step -1
                Dim nc As Ch = targets(i).Clone(Me) : nc.PageBreak = False
                InsertItems(targets(i).Pos + 1, New List(Of Ch) From {nc})
            Next
        End Sub

        ''' <summary>The mark ending the paragraph that holds p.</summary>
        Friend Function ParagraphAt(p As Integer) As Ch
            If Chars.Count = 0 Then Return Nothing
            Dim m As Integer = Math.Min(p, Chars.Count - 1)
            While m < Chars.Count - 1 AndAlso Not Chars(m).IsMark()
                m += 1
            End While
            Return Chars(m)
        End Function
    End Class

End Namespace
