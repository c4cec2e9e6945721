' Fills a Word form template from a DataReader, writing each record or group into a bookmarked
' range that is copied on for the next one. Run refuses a missing or closed reader and calls its
' parse steps in a fixed order: ParseCellList reads Range and Groups, and ParseImageList reads the
' formats that ParseCellList stores in Cells. Range is indexed from 0 to GroupString.Count, and
' the copy, page-break and no-data helpers pick their entry by a record's DataGroupLevel. Word
' range and bookmark references held in Range are released when Run ends, whether it succeeds or
' fails.
Imports WDReportGen.WDReport.StringPro
Imports Word = Microsoft.Office.Interop.Word

Namespace WDReport
Partial Friend Class FormReport
    Inherits ReportBase

    Public Structure RangeStruct
        Dim Name As String
        Dim WDBookmark As Word.Bookmark
        Dim WDRange As Word.Range
        Dim Length As Integer
    End Structure

    Public Structure CellStruct
        Dim Name As String
        Dim Format As String
        Dim PColor As Integer
        Dim NColor As Integer
        Dim ZColor As Integer
    End Structure

    ''' <summary>
    ''' Range names that start with this prefix are reported as the whole document, not as a named
    ''' bookmark, in ParseCellList's error messages.
    ''' </summary>
    Const BookmarkName As String = "WrptTempBookmark"

    Dim Cells() As CellStruct

    Dim Range() As RangeStruct

    Dim Bookmark() As Word.Bookmark
    Dim WordRange() As Word.Range
    Dim FormRangeLength() As Integer

    Dim CellFormat() As String
    Dim CellColor1() As Integer
    Dim CellColor2() As Integer
    Dim CellColor3() As Integer

    Friend Sub New()

        Initialize()

    End Sub

    ''' <summary>
    ''' Resets the base state and empties Cells and Range; ReDim to -1 leaves zero-length arrays
    ''' rather than Nothing, so Count and loops over them work before parsing.
    ''' </summary>
    Friend Shadows Sub Initialize()

        MyBase.Initialize()

        ReDim Cells(-1)

        ReDim Range(-1)

    End Sub

    ''' <summary>
    ''' Names cells from CellListString in list order, then finds each group's fields in that
    ''' group's Word range and stores the format read from each field code, searching from index
    ''' GroupString.Count down to 0. A missing field raises an ApplicationException naming the field
    ''' and range, which passes through unchanged; any other failure becomes a syntax error.
    ''' </summary>
    Public Overrides Sub ParseCellList()

        Dim Cellnum As Integer
        Dim i As Short, j As Short
        Dim strCellName(MaxItemsOfListCount - 1) As String
        Dim Field As Word.Field, wdFields As Word.Fields

        ' Cells is sized by Fields.Count, so a list with more names than fields fails on an index
        ' and is reported as a syntax error.
        ReDim Cells(Fields.Count - 1)
        Try
            SplitList(CellListString, Cellnum, strCellName)
            For i = 0 To Cellnum - 1
                Cells(i).Name = strCellName(i)
            Next

            For i = GroupString.Count To 0 Step -1

                wdFields = Range(i).WDRange.Fields

                For j = 0 To Groups(i).Fields.Count - 1
                    ' Cells is indexed by the field's Index, not by j, so the name searched for
                    ' comes from that field's position in the cell list.
                    Field = GetFieldByName(wdFields, Cells(Groups(i).Fields(j).Index).Name)
                    If Field Is Nothing Then
                        ' The top index is reported without a group number; lower indexes are
                        ' shown as group i + 1, so index 0 reads as group 1.
                        If i = GroupString.Count Then
                            Throw New ApplicationException("Can not find the field """ & Cells(Groups(i).Fields(j).Index).Name & """ in the range " & IIf(Left(Range(i).Name, Len(BookmarkName)) = BookmarkName, " (Document). ", " (Bookmark[" & Range(i).Name & "])."))
                        Else
                            Throw New ApplicationException("Can not find the field """ & Cells(Groups(i).Fields(j).Index).Name & """ in the range of group " & (i + 1) & IIf(Left(Range(i).Name, Len(BookmarkName)) = BookmarkName, " (Document). ", " (Bookmark[" & Range(i).Name & "])."))
                        End If
                    End If
                    Cells(Groups(i).Fields(j).Index).Format = GetFieldFormat(Field.Code.Text)

                Next

            Next

        Catch ae As ApplicationException
            Throw ae
        Catch ex As Exception

            Throw New Exception("Syntax error. Failed to parse cell list. " & ex.Message)

        Finally

            Field = Nothing
            wdFields = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' For each field flagged as an image, turns the format text taken from its field code into
    ''' ImageFormat(i), so Cells(i).Format must already be filled by ParseCellList.
    ''' </summary>
    Private Sub ParseImageList()

        MyBase.ParseImageList()

        Dim i As Short

        Try
            For i = 0 To Fields.Count - 1

                If IsImageField(i) Then

                    ParseImageFormat(Cells(i).Format, 0, ImageFormat(i))

                End If

            Next

        Catch ex As Exception

            Throw New Exception("Syntax error. Failed to parse image. " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Copies the range at level DataGroupLevel(i) and moves bookmarks onto the copy so the next
    ''' record writes into fresh text. The paste point is the furthest bookmark end among that range
    ''' and all deeper ones, so the copy lands after everything nested in it.
    ''' </summary>
    Private Sub AddOneGroupRange(ByVal i As Integer)

        Dim j As Short, EndLocation As Integer

        If RecordCount > 1 Then

            Range(DataGroupLevel(i)).WDRange.Copy()

            EndLocation = Range(DataGroupLevel(i)).WDBookmark.End

            For j = DataGroupLevel(i) + 1 To GroupString.Count
                If EndLocation < Range(j).WDBookmark.End Then EndLocation = Range(j).WDBookmark.End
            Next

            ' Example: a level range of Length 40 whose bookmark ends at 100, with one deeper
            ' bookmark ending at 120, is pasted at 120, and its bookmark then spans 120 to 160.
            wrf.Document.Range(EndLocation, EndLocation).Paste()

            Range(DataGroupLevel(i)).WDBookmark.End = Range(DataGroupLevel(i)).Length + EndLocation
            Range(DataGroupLevel(i)).WDBookmark.Start = EndLocation

        Else
            ' A single record fills the template itself, which Run then keeps.
            Exit Sub
        End If

        ' Lower-index ranges that lie inside the copied range move to the same place on the copy.
        For j = 0 To DataGroupLevel(i) - 1

            If Range(j).WDRange.InRange(Range(DataGroupLevel(i)).WDRange) Then

                Range(j).WDBookmark.End = Range(j).Length + EndLocation
                Range(j).WDBookmark.Start = EndLocation

            End If

        Next

        ' Deeper ranges keep their offset from the level range: with WDRange starts of 110 and 60
        ' the offset is 50, so a deeper range of Length 10 moves to 170 to 180 when EndLocation is
        ' 120.
        For j = DataGroupLevel(i) + 1 To GroupString.Count

            Range(j).WDBookmark.End = Range(j).Length + EndLocation + Range(j).WDRange.Start - Range(DataGroupLevel(i)).WDRange.Start
            Range(j).WDBookmark.Start = EndLocation + Range(j).WDRange.Start - Range(DataGroupLevel(i)).WDRange.Start

        Next

    End Sub

    ''' <summary>
    ''' Sets PageBreakBefore on the first paragraph at the current range's start, either every
    ''' PageBreakByGroup groups at PageBreakGroupLevel (1-based, hence the minus one) or every
    ''' PageBreakByRecord records.
    ''' </summary>
    Private Sub AddOnePageBreak(ByVal i As Integer)

        Dim StartLocation As Integer

        If PageBreakByGroup > 0 Then
            If PageBreakGroupLevel - 1 = DataGroupLevel(i) Then
                ' The count is checked before it rises, so with PageBreakByGroup 2 the counts 2, 4
                ' and so on break before the third, fifth and later groups, and the first group
                ' never breaks.
                If GroupCounterForPageBreak > 0 And GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then
                    StartLocation = Range(DataGroupLevel(i)).WDBookmark.Start
                    wrf.Document.Range(StartLocation, StartLocation).Paragraphs(1).PageBreakBefore = True
                    ' A group break restarts the record count, and the block below raises it to 1
                    ' for the record that opens the page.
                    RecordCounterForPageBreak = 0
                End If
                GroupCounterForPageBreak += 1
            End If
        End If

        If PageBreakByRecord > 0 Then
            ' After a break each page holds PageBreakByRecord records; with 3, the breaking record
            ' brings the count to 1, the next two bring it to 3, and the fourth finds 3 and
            ' breaks.
            If RecordCounterForPageBreak > 0 And RecordCounterForPageBreak = PageBreakByRecord Then
                StartLocation = Range(DataGroupLevel(i)).WDBookmark.Start
                wrf.Document.Range(StartLocation, StartLocation).Paragraphs(1).PageBreakBefore = True
                RecordCounterForPageBreak = 0
            End If
            RecordCounterForPageBreak += 1
        End If

    End Sub

    ''' <summary>
    ''' With no records, either cuts Range(0) or empties and unlinks each field found so no field
    ''' code remains, ignoring errors while clearing; with records, it only logs completion outside
    ''' window mode when a log interval is set.
    ''' </summary>
    Private Sub ProcessNoData()

        Dim i As Short, j As Short
        Dim Field As Word.Field, wdFields As Word.Fields

        If RecordCount = 0 Then

            If NoDataAction = NoDataActions.DeleteRange Then
                Range(0).WDRange.Cut()

            Else
                Try
                    For i = GroupString.Count To 0 Step -1

                        wdFields = Range(i).WDRange.Fields

                        For j = 0 To Groups(i).Fields.Count - 1
                            Field = GetFieldByName(wdFields, Cells(Groups(i).Fields(j).Index).Name)
                            If Not (Field Is Nothing) Then
                                ' Unlink replaces the field with its result, which has just been
                                ' set to empty text.
                                Field.Result.Text = ""
                                Field.Unlink()
                            End If
                        Next

                    Next
                Catch ex As Exception
                Finally

                    Field = Nothing
                    wdFields = Nothing

                End Try
            End If
        Else
            If Not isInWinMode And RecordIntervalInLog > 0 Then wrf.WriteLog(wrf.LogWriter, "Process complete.", True)
        End If

    End Sub

    ''' <summary>
    ''' Relative names are joined to TemplateFolder, URLs are used as given, and a blank name
    ''' inserts nothing; a negative width or height means that size is not given.
    ''' </summary>
    Private Sub AddImageFileInRange(ByRef wdRange As Word.Range, ByVal strImageFileName As String, ByVal imfFormat As ImageFormatStruct)

        Dim wdInlineshape As Word.InlineShape, wdShape As Word.Shape


        Try

            strImageFileName = Trim(strImageFileName)

            If Not strImageFileName = "" Then
                If IsURL(strImageFileName) Then

                Else
                    strImageFileName = My.Computer.FileSystem.CombinePath(TemplateFolder, strImageFileName)
                End If


                ' For inline pictures, one given size locks the aspect ratio so the other follows,
                ' both given sets both, and neither keeps the picture's own size.
                If imfFormat.Type = Word.WdWrapType.wdWrapInline Then

                    ' LinkToFile False with SaveWithDocument True embeds the picture in the
                    ' document.
                    wdInlineshape = wrf.Document.InlineShapes.AddPicture(strImageFileName, False, True, wdRange)

                    With wdInlineshape
                        If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                            .LockAspectRatio = True
                            .Height = imfFormat.Height
                        ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                            .LockAspectRatio = True
                            .Width = imfFormat.Width
                        ElseIf imfFormat.Width >= 0 And imfFormat.Height >= 0 Then
                            .Width = imfFormat.Width
                            .Height = imfFormat.Height
                        End If
                    End With

                Else

                    ' A floating shape gets its size from AddPicture only when both sizes are
                    ' given; a single given size is applied below with the aspect ratio locked.
                    If imfFormat.Width < 0 Or imfFormat.Height < 0 Then
                        wdShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , , , wdRange)

                    Else
                        wdShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , imfFormat.Width, imfFormat.Height, wdRange)
                    End If

                    With wdShape

                        If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                            .LockAspectRatio = True
                            .Height = imfFormat.Height
                        ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                            .LockAspectRatio = True
                            .Width = imfFormat.Width
                        End If
                        .WrapFormat.Type = imfFormat.Type

                    End With

                End If
            End If

        Catch ex As Exception
            ' If a log writer is present, the error is logged; the range text becomes "#Error".
            If wrf.LogWriter IsNot Nothing Then
                wrf.WriteErrLog(wrf.LogWriter, "Failed to insert the image file """ & strImageFileName & """. " & ex.Message, "")
            End If
            If Not (wdRange Is Nothing) Then wdRange.Text = "#Error"

        Finally

            wdShape = Nothing
            wdInlineshape = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Parse steps run in this order before any record is read; ApplicationExceptions pass through
    ''' unchanged, and other errors are wrapped as FormReport errors.
    ''' </summary>
    Public Shadows Sub Run()

        If DataReader Is Nothing OrElse DataReader.IsClosed Then
            Throw New ApplicationException("The DataReader object is closed.")
        End If

        ParseField()

        ParseGroup()

        ParseGroupRange()

        ParseRange()

        ParseCellList()

        ParseImageList()

        ParsePageBreak()

        Try

            Do  'Figure out the value of each field
                ' ReadByGroup is used only when groups are defined, and each read is processed
                ' before ReadFinished is tested.
                If GroupString.Count > 0 Then
                    ReadByGroup(DataReader, Groups)
                Else
                    Read(DataReader)
                End If


                ProcessByRecord()

            Loop Until ReadFinished

            ' With more than one record the copies follow the template, so the template range
            ' itself is removed.
            If RecordCount > 1 Then Range(0).WDRange.Cut()

            ' Runs after the loop, so RecordCount is final.
            ProcessNoData()


        Catch ae As ApplicationException
            Throw ae
        Catch ex As Exception
            Throw New Exception("Error in FormReport. " & ex.Message)
        Finally
            ' Clearing every stored Word range and bookmark in Finally drops the references even
            ' when processing fails.
            Dim i As Short
            For i = 0 To Range.Count - 1
                Range(i).WDRange = Nothing
                Range(i).WDBookmark = Nothing
            Next
        End Try

    End Sub

End Class
End Namespace
