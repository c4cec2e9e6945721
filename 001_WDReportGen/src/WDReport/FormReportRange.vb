Imports Word = Microsoft.Office.Interop.Word

Namespace WDReport
Partial Friend Class FormReport

    ' Points Range(i) at the bookmark strName or, when it is "", at a temporary bookmark over the
    ' whole document. Each level gets its own bookmark because each one moves on its own.
    Private Sub SetRange(ByVal i As Integer, ByVal strName As String)

        If strName = "" Then
            strName = BookmarkName & i
            wrf.Document.Bookmarks.Add(strName, wrf.Document.Content)
        ElseIf Not wrf.Document.Bookmarks.Exists(strName) Then
            Throw New ApplicationException("Syntax error. The bookmark """ & strName & """ does not exist.")
        End If

        Range(i).Name = strName
        Range(i).WDBookmark = wrf.Document.Bookmarks(strName)
        ' WDRange stays on the unfilled template, which every copy is taken from, while the
        ' bookmark moves on to the newest copy.
        Range(i).WDRange = wrf.Document.Range(Range(i).WDBookmark.Start, Range(i).WDBookmark.End)
        Range(i).Length = Range(i).WDRange.End - Range(i).WDRange.Start

    End Sub

    Public Overrides Sub ParseRange()

        ' ParseGroupRange has already sized Range; the detail level is the last entry.
        ReDim Preserve Range(GroupString.Count)
        SetRange(GroupString.Count, RangeString)

    End Sub

    Public Overrides Sub ParseGroupRange()

        Dim i As Integer

        ReDim Range(GroupString.Count)
        For i = 0 To GroupString.Count - 1
            If i < GroupRangeString.Count Then
                SetRange(i, GroupRangeString(i))
            Else
                SetRange(i, "")
            End If
        Next

    End Sub

    ' Fills the buffered records one by one: each gets a copy of the range of the level that
    ' changed, placed after the previous copy, and the fields of that level and the deeper ones.
    Private Sub ProcessByRecord()

        Dim i As Integer, j As Integer, k As Integer, idx As Integer
        Dim Field As Word.Field, wdFields As Word.Fields, wdRange As Word.Range
        Dim Value As Object

        If RecordIntervalInLog = 0 And StartUp.recordIntervalInLog > 0 Then
            If StartUp.recordIntervalInLog > 1 Then
                RecordIntervalInLog = CInt(StartUp.recordIntervalInLog)
            Else
                RecordIntervalInLog = CInt(RecordCount * StartUp.recordIntervalInLog)
            End If
        End If

        For i = 0 To RecordCountInBuffer - 1

            wrf.ShowProcessRecords(i + 1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)

            AddOneGroupRange(i)

            AddOnePageBreak(i)

            ' The detail level changes with every record, the groups from the record's level on.
            For j = GroupString.Count To DataGroupLevel(i) Step -1

                wdFields = Range(j).WDBookmark.Range.Fields

                ' All fields of the level are looked up before any is filled: a filled field
                ' shows its value, which GetFieldByName could take for the next name.
                Dim LevelFields(Groups(j).Fields.Count - 1) As Word.Field
                For k = 0 To Groups(j).Fields.Count - 1
                    LevelFields(k) = GetFieldByName(wdFields, Cells(Groups(j).Fields(k).Index).Name)
                Next

                For k = 0 To Groups(j).Fields.Count - 1
                    idx = Groups(j).Fields(k).Index
                    Field = LevelFields(k)
                    If IsImageField(idx) Then
                        ' The picture takes the place of the field.
                        wdRange = Field.Result
                        wdRange.Text = ""
                        Field.Unlink()
                        AddImageFileInRange(wdRange, DataBuffer(i, idx), ImageFormat(idx))
                    Else
                        ' The code keeps the value with its switches; the result shows it
                        ' formatted as the switch asks.
                        Value = DataBuffer(i, idx)
                        SetFieldValue(Field, Value)
                        If Cells(idx).Format <> "" And (Fields(idx).Type = DataTypes.NumericType Or Fields(idx).Type = DataTypes.DateType) Then
                            Value = Format(Value, Cells(idx).Format)
                        End If
                        Field.Result.Text = Value
                    End If
                Next

            Next

        Next

        ' Once all records are in, the temporary bookmarks go; Run's Cut and ProcessNoData work
        ' on WDRange.
        If ReadFinished Then
            For j = 0 To Range.Count - 1
                If Left(Range(j).Name, Len(BookmarkName)) = BookmarkName Then Range(j).WDBookmark.Delete()
            Next
        End If

        Field = Nothing
        wdFields = Nothing
        wdRange = Nothing

    End Sub

End Class
End Namespace
