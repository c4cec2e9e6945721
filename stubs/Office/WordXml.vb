' Stand-in for Microsoft Word (Microsoft Office, the host program, is not to be had here): the
' document file. Documents.Open reads and Document.SaveAs writes this plain XML format (no
' .doc/.docx):
'
'   <document>
'     <variable name="Title">value</variable>                  document variables
'     <p pageBreakBefore="1" color="255">text                   a paragraph; its attributes are its mark's
'       <r color="255">red text</r>                             a run with a font colour (Word's BGR number)
'       <field code=" MERGEFIELD Name ">«Name»</field>          a field: code, and its result as content
'       <picture file="a.png" width="30" height="20"/>          an inline picture (sizes in points;
'                                                               lockAspectRatio="1" optional)
'       <shape file="a.png" width="30" height="20" wrap="3"/>   a floating picture anchored here (wrap:
'                                                               Word's WdWrapType number)
'       <chart width="300" height="200"><row><c>Name</c><c>12.5</c></row></chart>  a chart as inline shape
'                                                               and its data sheet, row by row from A1
'     </p>
'     <table>
'       <tr><td width="100" height="20"><p>cell text</p></td></tr>   cells hold paragraphs and tables
'     </table>                                                  (td also takes leftPadding, rightPadding,
'     <bookmarkStart name="x"/> ... <bookmarkEnd name="x"/>     topPadding, bottomPadding)
'     <bookmark name="y"> ... </bookmark>                       (also read: a bookmark around content)
'   </document>
'
' Bookmark marks may stand anywhere (between blocks, in a paragraph, in a table). Each <p> ends
' with a paragraph mark; the last <p> of a <td> ends the cell instead. Whitespace-only text
' between blocks is ignored; text inside <p> is kept as written. A <td> holding no <p> or <table>
' is read as one paragraph (<td>Qty</td>). The color attribute of <p> is its mark's colour only
' (by default the colour of its last character); colours are Word's numbers, automatic when
' absent. Cell sizes default to width 100, height 20, paddings 5.4 left and right, 0 top and
' bottom (points). Chart cells that read as numbers are numbers. Field.Update evaluates QUOTE
' and DOCVARIABLE codes (with \# and \@ switches); other results stay as written.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml

Namespace Microsoft.Office.Interop.Word

    Partial Public Class Document

        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Friend Shared Function Load(file As String) As Document
            Dim x As New XmlDocument With {.PreserveWhitespace = True}
            x.Load(file)
            Dim d As New Document()
            Dim rd As New XmlIn(d)
            rd.Blocks(x.DocumentElement, Nothing, Nothing)
            If d.Chars.Count = 0 OrElse Not d.Chars(d.Chars.Count - 1).IsMark() OrElse d.Chars(d.Chars.Count - 1).Kind <> ChKind.Text Then
                d.Chars.Add(New Ch(ChKind.Text, vbCr))
            End If
            For Each b In rd.Open.Keys
                d.Marks.Add(New Bookmark(d, b, rd.Open(b), rd.Open(b)))
            Next
            For Each b In rd.Marks
                d.Marks.Add(b)
            Next
            d.Version += 1
            Return d
        End Function

        Private Class XmlIn
            Private ReadOnly D As Document
            Friend Open As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Friend Marks As New List(Of Bookmark)

            Friend Sub New(d As Document)
                Me.D = d
            End Sub

            Private Sub Add(c As Ch)
                D.Chars.Add(c)
            End Sub

            Private Shared Function Num(e As XmlElement, name As String, def As Single) As Single
                Dim a As String = e.GetAttribute(name)
                If a = "" Then Return def
                Return Single.Parse(a, Inv)
            End Function

            Private Shared Function ColorOf(e As XmlElement, def As Integer) As Integer
                Dim a As String = e.GetAttribute("color")
                If a = "" Then Return def
                Return Integer.Parse(a, Inv)
            End Function

            ''' <summary>Bookmark elements, anywhere; True when the element was one.</summary>
            Private Function Mark(e As XmlElement, inline As Boolean, lastP As XmlElement, color As Integer, Optional props As CellProps = Nothing) As Boolean
                Dim name As String = e.GetAttribute("name")
                Select Case e.Name
                    Case "bookmarkStart"
                        Open(name) = D.Chars.Count
                    Case "bookmarkEnd"
                        Dim s As Integer = D.Chars.Count
                        If Open.ContainsKey(name) Then s = Open(name) : Open.Remove(name)
                        Marks.Add(New Bookmark(D, name, s, D.Chars.Count))
                    Case "bookmark"
                        Dim s As Integer = D.Chars.Count
                        If inline Then Runs(e, color) Else Blocks(e, lastP, props)
                        Marks.Add(New Bookmark(D, name, s, D.Chars.Count))
                    Case Else
                        Return False
                End Select
                Return True
            End Function

            ''' <summary>Paragraphs and tables; lastP's mark ends the cell.</summary>
            Friend Sub Blocks(parent As XmlElement, lastP As XmlElement, Optional props As CellProps = Nothing)
                For Each n As XmlNode In parent.ChildNodes
                    Dim e As XmlElement = TryCast(n, XmlElement)
                    If e Is Nothing Then Continue For
                    Select Case e.Name
                        Case "p"
                            Dim col As Integer = ColorOf(e, Ch.AutoColor)
                            Dim before As Integer = D.Chars.Count
                            Runs(e, Ch.AutoColor)
                            Dim m As Ch
                            If e Is lastP Then m = New Ch(ChKind.CellEnd) Else m = New Ch(ChKind.Text, vbCr)
                            m.Color = col
                            If e.GetAttribute("color") = "" AndAlso D.Chars.Count > before Then m.Color = D.Chars(D.Chars.Count - 1).Color
                            m.PageBreak = e.GetAttribute("pageBreakBefore") = "1"
                            If e Is lastP Then m.Obj = props
                            Add(m)
                        Case "table"
                            Add(New Ch(ChKind.TableStart))
                            For Each rn As XmlNode In e.ChildNodes
                                Dim re As XmlElement = TryCast(rn, XmlElement)
                                If re Is Nothing OrElse Mark(re, False, Nothing, Ch.AutoColor) Then Continue For
                                For Each cn As XmlNode In re.ChildNodes
                                    Dim ce As XmlElement = TryCast(cn, XmlElement)
                                    If ce Is Nothing OrElse Mark(ce, False, Nothing, Ch.AutoColor) Then Continue For
                                    Dim p As New CellProps With {
                                        .Width = Num(ce, "width", 100), .Height = Num(ce, "height", 20),
                                        .LeftPadding = Num(ce, "leftPadding", 5.4F), .RightPadding = Num(ce, "rightPadding", 5.4F),
                                        .TopPadding = Num(ce, "topPadding", 0), .BottomPadding = Num(ce, "bottomPadding", 0)}
                                    Dim last As XmlElement = LastBlock(ce)
                                    Dim before As Integer = D.Chars.Count
                                    If last IsNot Nothing Then
                                        Blocks(ce, If(last.Name = "p", last, Nothing), p)
                                    ElseIf ce.InnerText.Trim() <> "" OrElse ce.SelectSingleNode("*") IsNot Nothing Then
                                        Runs(ce, Ch.AutoColor)
                                    End If
                                    If last Is Nothing OrElse last.Name <> "p" Then
                                        Dim m As New Ch(ChKind.CellEnd) With {.Obj = p}
                                        If last Is Nothing AndAlso D.Chars.Count > before Then m.Color = D.Chars(D.Chars.Count - 1).Color
                                        Add(m)
                                    End If
                                Next
                                Add(New Ch(ChKind.RowEnd))
                            Next
                            Add(New Ch(ChKind.TableEnd))
                        Case "variable"
                            D.Vars.Add(New Variable(e.GetAttribute("name"), e.InnerText))
                        Case Else
                            Mark(e, False, lastP, Ch.AutoColor, props)
                    End Select
                Next
            End Sub

            Private Shared Function LastBlock(e As XmlElement) As XmlElement
                For i As Integer = e.ChildNodes.Count - 1 To 0 Step -1
                    Dim c As XmlElement = TryCast(e.ChildNodes(i), XmlElement)
                    If c Is Nothing Then Continue For
                    If c.Name = "p" OrElse c.Name = "table" Then Return c
                    If c.Name = "bookmark" Then
                        Dim inner As XmlElement = LastBlock(c)
                        If inner IsNot Nothing Then Return inner
                    End If
                Next
                Return Nothing
            End Function

            Private Sub Runs(parent As XmlElement, color As Integer)
                For Each n As XmlNode In parent.ChildNodes
                    If TypeOf n Is XmlCharacterData AndAlso Not TypeOf n Is XmlComment Then
                        For Each c As Char In n.Value
                            Add(New Ch(ChKind.Text, c, color))
                        Next
                        Continue For
                    End If
                    Dim e As XmlElement = TryCast(n, XmlElement)
                    If e Is Nothing Then Continue For
                    Select Case e.Name
                        Case "r"
                            Runs(e, ColorOf(e, color))
                        Case "field"
                            Add(New Ch(ChKind.FieldBegin, ChrW(0), color))
                            For Each c As Char In e.GetAttribute("code")
                                Add(New Ch(ChKind.Text, c, color))
                            Next
                            Add(New Ch(ChKind.FieldSep, ChrW(0), color))
                            Runs(e, color)
                            Add(New Ch(ChKind.FieldEnd, ChrW(0), color))
                        Case "picture", "chart", "shape"
                            Dim c As New Ch(If(e.Name = "shape", ChKind.Shape, ChKind.Picture), ChrW(0), color)
                            Dim s As InlineShape
                            If e.Name = "shape" Then
                                Dim sh As New Shape(D, c, "")
                                sh.WrapFormat.Type = CType(CInt(Num(e, "wrap", 0)), WdWrapType)
                                s = sh
                            Else
                                s = New InlineShape(D, c, "")
                            End If
                            s.FileName = e.GetAttribute("file")
                            s.Width = Num(e, "width", 100) : s.Height = Num(e, "height", 100)
                            If e.GetAttribute("lockAspectRatio") = "1" Then s.LockAspectRatio = Core.MsoTriState.msoTrue
                            If e.Name = "chart" Then
                                s.ChartObj = New Chart()
                                Dim r As Integer = 0
                                For Each re As XmlElement In e.GetElementsByTagName("row")
                                    r += 1
                                    Dim k As Integer = 0
                                    For Each ce As XmlElement In re.GetElementsByTagName("c")
                                        k += 1
                                        Dim v As Double
                                        If Double.TryParse(ce.InnerText, NumberStyles.Float, Inv, v) Then
                                            s.ChartObj.Sheet.SetValue(r, k, v)
                                        Else
                                            s.ChartObj.Sheet.SetValue(r, k, ce.InnerText)
                                        End If
                                    Next
                                Next
                            End If
                            c.Obj = s
                            Add(c)
                        Case Else
                            Mark(e, True, Nothing, color)
                    End Select
                Next
            End Sub
        End Class

        Friend Sub Save(file As String)
            EnsureIndex()
            Dim st As New XmlWriterSettings With {.NewLineHandling = NewLineHandling.Entitize, .Encoding = New System.Text.UTF8Encoding(False)}
            Using w As XmlWriter = XmlWriter.Create(file, st)
                Dim o As New XmlOut(Me, w)
                w.WriteStartElement("document")
                For Each v In Vars
                    w.WriteWhitespace(vbLf)
                    w.WriteStartElement("variable") : w.WriteAttributeString("name", v.Name) : w.WriteString(v.Value) : w.WriteEndElement()
                Next
                o.Blocks(0, Chars.Count, Nothing)
                o.MarksAt(Chars.Count)
                w.WriteWhitespace(vbLf)
                w.WriteEndElement()
                w.WriteWhitespace(vbLf)
            End Using
        End Sub

        Private Class XmlOut
            Private ReadOnly D As Document
            Private ReadOnly W As XmlWriter
            Private ReadOnly Starts As New Dictionary(Of Integer, List(Of Bookmark))
            Private ReadOnly Ends As New Dictionary(Of Integer, List(Of Bookmark))

            Friend Sub New(d As Document, w As XmlWriter)
                Me.D = d
                Me.W = w
                Dim l As New List(Of Bookmark)(d.Marks)
                l.Sort(Function(x, y) String.Compare(x.Name, y.Name, StringComparison.OrdinalIgnoreCase))
                For Each b In l
                    If Not Starts.ContainsKey(b.R.S) Then Starts(b.R.S) = New List(Of Bookmark)
                    Starts(b.R.S).Add(b)
                    If Not Ends.ContainsKey(b.R.E) Then Ends(b.R.E) = New List(Of Bookmark)
                    Ends(b.R.E).Add(b)
                Next
            End Sub

            ''' <summary>Bookmark marks that fall at position i (ends first; an empty bookmark's
            ''' end right after its start).</summary>
            Friend Sub MarksAt(i As Integer)
                If Ends.ContainsKey(i) Then
                    For Each b In Ends(i)
                        If b.R.S < i Then Empty("bookmarkEnd", b.Name)
                    Next
                End If
                If Starts.ContainsKey(i) Then
                    For Each b In Starts(i)
                        Empty("bookmarkStart", b.Name)
                        If b.R.E = i Then Empty("bookmarkEnd", b.Name)
                    Next
                End If
            End Sub

            Private Sub Empty(tag As String, name As String)
                W.WriteStartElement(tag) : W.WriteAttributeString("name", name) : W.WriteEndElement()
            End Sub

            Private Sub Attr(name As String, v As Single, def As Single)
                If v <> def Then W.WriteAttributeString(name, v.ToString(Inv))
            End Sub

            ''' <summary>Writes [s, e) as blocks; cellEnd, when given, is the mark ending the cell.</summary>
            Friend Sub Blocks(s As Integer, e As Integer, cellEnd As Ch)
                Dim i As Integer = s
                Dim endsWithPara As Boolean = False
                While i < e
                    Dim c As Ch = D.Chars(i)
                    If c.Kind = ChKind.TableStart AndAlso c.Match IsNot Nothing Then
                        MarksAt(i)
                        W.WriteWhitespace(vbLf)
                        Table(c.Info)
                        i = c.Match.Pos + 1
                        endsWithPara = False
                    ElseIf c.Kind = ChKind.TableStart OrElse c.Kind = ChKind.TableEnd OrElse c.Kind = ChKind.RowEnd OrElse c.Kind = ChKind.CellEnd Then
                        MarksAt(i) ' a stray marker: dropped
                        i += 1
                    Else
                        Dim m As Integer = i
                        While m < e AndAlso Not D.Chars(m).IsMark() AndAlso D.Chars(m).Kind <> ChKind.TableStart AndAlso D.Chars(m).Kind <> ChKind.TableEnd
                            m += 1
                        End While
                        Dim mark As Ch = If(m < e AndAlso D.Chars(m).IsMark() AndAlso D.Chars(m).Kind = ChKind.Text, D.Chars(m), Nothing)
                        If mark Is Nothing AndAlso m = e Then mark = cellEnd
                        Para(i, m, If(mark, New Ch(ChKind.Text, vbCr)))
                        If m < e AndAlso D.Chars(m).Kind = ChKind.Text Then m += 1
                        i = m
                        endsWithPara = (mark IsNot Nothing AndAlso mark Is cellEnd)
                    End If
                End While
                If cellEnd IsNot Nothing AndAlso Not endsWithPara Then
                    Para(e, e, cellEnd)
                End If
            End Sub

            Private Sub Para(s As Integer, e As Integer, mark As Ch)
                W.WriteWhitespace(vbLf)
                W.WriteStartElement("p")
                If mark.PageBreak Then W.WriteAttributeString("pageBreakBefore", "1")
                Dim derived As Integer = If(e > s, D.Chars(e - 1).Color, Ch.AutoColor)
                If mark.Color <> derived Then W.WriteAttributeString("color", mark.Color.ToString(Inv))
                Dim depth As Integer = 0 ' open <field> elements
                Dim i As Integer = s
                While i < e
                    MarksAt(i)
                    Dim c As Ch = D.Chars(i)
                    Select Case c.Kind
                        Case ChKind.Text
                            Dim j As Integer = i
                            While j < e AndAlso D.Chars(j).Kind = ChKind.Text AndAlso D.Chars(j).Color = c.Color AndAlso (j = i OrElse Not Starts.ContainsKey(j) AndAlso Not Ends.ContainsKey(j))
                                j += 1
                            End While
                            Dim t As New System.Text.StringBuilder
                            For k As Integer = i To j - 1
                                t.Append(D.Chars(k).C)
                            Next
                            If c.Color <> Ch.AutoColor Then
                                W.WriteStartElement("r") : W.WriteAttributeString("color", c.Color.ToString(Inv)) : W.WriteString(t.ToString()) : W.WriteEndElement()
                            Else
                                W.WriteString(t.ToString())
                            End If
                            i = j
                            Continue While
                        Case ChKind.FieldBegin
                            If c.Match IsNot Nothing AndAlso c.Match.Pos < e Then
                                Dim se As Integer = If(c.Sep, c.Match).Pos
                                W.WriteStartElement("field")
                                W.WriteAttributeString("code", D.GetText(i + 1, se))
                                depth += 1
                                i = If(c.Sep Is Nothing, se, se + 1)
                                Continue While
                            End If
                        Case ChKind.FieldEnd
                            If depth > 0 Then W.WriteEndElement() : depth -= 1
                        Case ChKind.Picture, ChKind.Shape
                            Dim sh As InlineShape = CType(c.Obj, InlineShape)
                            W.WriteStartElement(If(c.Kind = ChKind.Shape, "shape", If(sh.HasChart, "chart", "picture")))
                            If sh.FileName <> "" Then W.WriteAttributeString("file", sh.FileName)
                            W.WriteAttributeString("width", sh.Width.ToString(Inv))
                            W.WriteAttributeString("height", sh.Height.ToString(Inv))
                            If sh.LockAspectRatio = Core.MsoTriState.msoTrue Then W.WriteAttributeString("lockAspectRatio", "1")
                            If TypeOf sh Is Shape Then
                                Dim f As Shape = CType(sh, Shape)
                                W.WriteAttributeString("wrap", CInt(f.WrapFormat.Type).ToString(Inv))
                            End If
                            If sh.HasChart Then ChartData(sh.ChartObj.Sheet)
                            W.WriteEndElement()
                    End Select
                    i += 1
                End While
                While depth > 0
                    W.WriteEndElement() : depth -= 1
                End While
                MarksAt(e)
                W.WriteEndElement()
            End Sub

            Private Sub ChartData(sheet As Excel.Worksheet)
                Dim maxR As Integer, maxC As Integer
                sheet.Bounds(maxR, maxC)
                For r As Integer = 1 To maxR
                    W.WriteStartElement("row")
                    For k As Integer = 1 To maxC
                        Dim v As Object = sheet.GetValue(r, k)
                        W.WriteStartElement("c")
                        If v IsNot Nothing Then W.WriteString(Convert.ToString(v, Inv))
                        W.WriteEndElement()
                    Next
                    W.WriteEndElement()
                Next
            End Sub

            Private Sub Table(t As TableInfo)
                W.WriteStartElement("table")
                For ri As Integer = 0 To t.Rows.Count - 1
                    W.WriteWhitespace(vbLf)
                    W.WriteStartElement("tr")
                    For ci As Integer = 0 To t.Rows(ri).Cells.Count - 1
                        Dim c As Ch = t.Rows(ri).Cells(ci)
                        W.WriteStartElement("td")
                        Dim p As CellProps = If(TryCast(c.Obj, CellProps), New CellProps)
                        Attr("width", p.Width, 100) : Attr("height", p.Height, 20)
                        Attr("leftPadding", p.LeftPadding, 5.4F) : Attr("rightPadding", p.RightPadding, 5.4F)
                        Attr("topPadding", p.TopPadding, 0) : Attr("bottomPadding", p.BottomPadding, 0)
                        Blocks(t.CellStart(ri, ci), c.Pos, c)
                        W.WriteEndElement()
                    Next
                    MarksAt(t.Rows(ri).REnd.Pos)
                    W.WriteEndElement()
                Next
                MarksAt(t.E.Pos)
                W.WriteWhitespace(vbLf)
                W.WriteEndElement()
            End Sub
        End Class

    End Class

End Namespace
