' Fills one Word table from a data reader, using the table itself as the template: each field is
' mapped to a cell, and any text in that cell is read as the field's display format and then
' cleared. Run checks its inputs, runs the parse steps in a fixed order, then reads records into a
' buffer one pass at a time until ReadFinished. When there are no groups, or every group level
' spans the same rows (or columns), each buffer is handled in one pass by AdjustRange,
' AddPageBreak, FillData and ChangeRange; otherwise ProcessByRecord grows the table one group
' range per record. The Cells, Range, RangeBeginRow and RangeBeginColumn arrays are the shared
' state: parsing sets them, and the fill steps shift them as the table grows. FillOrder chooses
' the axis: SameInGroupLevel grows the table by rows, any other value by columns.
Imports System.Text.RegularExpressions
Imports WDReportGen.WDReport.StringPro
Imports Microsoft.Office.Interop

Namespace WDReport

    ''' <summary>
    ''' Keeps the per-field cell map and the nested range geometry for one Word table, and drives
    ''' the fill through Run. Table must be assigned before Run, which throws otherwise; the fields,
    ''' groups, range strings and data buffer come from ReportBase members.
    ''' </summary>
    Friend Class TableReport
        Inherits ReportBase

        'Cells description:
        'In the cell list, if left column or top row is empty, cell address is handled automatically
        'Only orders: left to right or top to bottom is supported

        'DefaultRange
        '   Top-Left cell of default range
        '   Bottom-Right cell of default range

        'Cells
        '   Top-Left cell address of every fields of a record
        Public Structure CellStruct
            ''' <summary>
            ''' One-based table row of the field's cell; ParseCellList rejects values below 1, and
            ''' elsewhere in this class 0 serves as a not-yet-set marker while bounding boxes are
            ''' built.
            ''' </summary>
            Public Row As Integer
            ''' <summary>
            ''' One-based table column, with the same rules as Row; in column fill order the fill
            ''' steps add multiples of the range width to it.
            ''' </summary>
            Public Column As Integer
            ''' <summary>
            ''' Taken from the template cell's text by GetCellFormat; an empty value means the
            ''' buffered value is written as it is, while a non-empty one is passed to Format for
            ''' numeric and date fields.
            ''' </summary>
            Public Format As String  'cell value format
            ''' <summary>
            ''' Font colors for a positive, negative and zero value of a numeric field, read from
            ''' the template cell only when a format was found; when all three are equal the fill
            ''' code leaves the font color untouched.
            ''' </summary>
            Public PColor As Integer
            Public NColor As Integer
            Public ZColor As Integer
        End Structure

        'Default range description:
        '   BeginCell
        '       Top-Left cell of every item range (range format)
        '   EndCell
        '       Bottom-Right cell of every item range (range format)

        'Range description:
        '   BeginCell
        '       Top-Left cell of every item range (range format)
        '   EndCell
        '       Bottom-Right cell of every item range (range format)
        Public Structure RangeStruct
            ''' <summary>
            ''' Only Row and Column of the two corner cells are used; the format and color members
            ''' of CellStruct stay unset here.
            ''' </summary>
            Public BeginCell As CellStruct
            Public EndCell As CellStruct
            ''' <summary>
            ''' Kept equal to EndCell.Row - BeginCell.Row + 1 by the code that sets the corners,
            ''' e.g. rows 3 to 6 give 4; the fill steps multiply it by record counts to find row
            ''' offsets.
            ''' </summary>
            Public Height As Integer
            ''' <summary>
            ''' Column span, EndCell.Column - BeginCell.Column + 1, used the same way as Height when
            ''' the table grows by columns.
            ''' </summary>
            Public Width As Integer
        End Structure

        ''' <summary>
        ''' One entry per field, indexed by field number; on the buffer path ChangeRange moves the
        ''' entries with the ranges after each buffer, so they address the slot for the next buffer.
        ''' </summary>
        Private Cells() As CellStruct
        ''' <summary>
        ''' Sized GroupString.Count + 1: index 0 is the outermost group level, higher indices are
        ''' inner levels, and the last entry is the range of a single record.
        ''' </summary>
        Private Range() As RangeStruct
        ''' <summary>
        ''' Bounding box of the cells of non-group fields, built by ParseRange; along the fill
        ''' direction it is replaced by the parsed record range when a range string is given.
        ''' </summary>
        Private DefaultRange As RangeStruct
        ''' <summary>
        ''' Copied from DefaultRange by ParseRange, then widened by ParseGroupRange to the cells of
        ''' every field and, along the fill direction, to the outermost group range; ChangeRange
        ''' shifts it with the other ranges.
        ''' </summary>
        Private DefaultGroupRange As RangeStruct
        ''' <summary>
        ''' Begin row of every level as it stood after parsing; AddOneGroupRange uses it to find the
        ''' rows to copy, ProcessByRecord uses it as the origin for cell offsets, and Run uses level
        ''' 0's entry to remove the leftover template.
        ''' </summary>
        Private RangeBeginRow() As Integer
        ''' <summary>
        ''' Column counterpart of RangeBeginRow, used in the same places when the table grows by
        ''' columns.
        ''' </summary>
        Private RangeBeginColumn() As Integer
        'If there's group and grouprange is defined like Sheet1! $A$1:$B$6;;;Sheet2! $A$7:$B$10,
        'copy range A3:B6 first, then copy A7:B10. After copy a same rowdata ,the next copy will
        'overwrite the incorrect rowdata. IsEntireRowOrColumn = True to avoid this problem.
        Private IsEntireRowOrColumn As Boolean

        'Table objects
        Friend Table As Word.Table

        'Other variables
        'Check whether the same insert range for groups. True: that all the ranges for groups are same; False: otherwise
        Private IsSameInsertRange As Boolean

        'Variables for table default template
        'Default template include the cells which are not included in "cell list" and the filled cells are the same as
        'the last record.
        Private DefaultCells() As CellStruct
        Private DefaultCellsValue() As Object

        ''' <summary>
        ''' Calling Initialize here leaves the arrays at zero length rather than Nothing, so loops
        ''' over Count, such as the DefaultCells loops in ChangeRange, run zero times on a fresh
        ''' object.
        ''' </summary>
        Friend Sub New()

            Initialize()

        End Sub

        ''' <summary>
        ''' Declared Shadows, so a call made through a ReportBase reference runs only the base
        ''' Initialize and skips the resets below.
        ''' </summary>
        Friend Shadows Sub Initialize()

            MyBase.Initialize()

            Table = Nothing

            ' An upper bound of -1 gives zero-length arrays.
            ReDim Cells(-1)
            ReDim DefaultCells(-1)
            ReDim DefaultCellsValue(-1)

            IsSameInsertRange = True
        End Sub

        ''' <summary>
        ''' Turns CellListString into one table address per field, in field order. An explicit entry
        ''' is parsed; a missing or empty one is placed next to the previous field's cell. Each
        ''' address is checked against the table size, and any text found in the cell is read as the
        ''' field's format and then removed from the template.
        ''' </summary>
        Public Overrides Sub ParseCellList()

            'Parse Value of DataGroupCell into array
            Dim bAdd As Boolean
            ' Used as the number of entries SplitList found: zero means the cell parameter is
            ' missing, and fields whose index is at or beyond it get derived addresses.
            Dim iCellBase As Integer
            ' Indexed by field number below, so Fields.Count must not exceed MaxItemsOfListCount.
            Dim aryString(MaxItemsOfListCount - 1) As String

            ' Both arrays are rebuilt with one slot per field, so addresses and group flags from
            ' an earlier parse are dropped.
            ReDim Cells(Fields.Count - 1)
            ReDim IsGroupField(Fields.Count - 1)

            'Parse cell list such as A1;;A3
            SplitList(CellListString, iCellBase, aryString)
            ' The first entry must be explicit because every derived address is computed from the
            ' field before it; an empty first entry would leave nothing to derive from.
            If iCellBase = 0 Then
                Throw New ApplicationException("Syntax error. There is a lack of the parameter ""CELL"".")
            ElseIf aryString(0) = "" Then
                Throw New ApplicationException("Syntax error. It is not a valid cell """" for the parameter ""CELL"".")
            End If

            Try
                Dim iRowNum As Integer
                Dim iColNum As Integer
                Dim iIter As Integer
                iRowNum = Table.Rows.Count
                iColNum = Table.Columns.Count

                'Set Cells(i).row and Cells(i).column
                For iIter = 0 To Fields.Count - 1

                    'Check whether it is default cell
                    bAdd = True
                    ' Entries past iCellBase were not filled by SplitList, so those fields keep
                    ' bAdd True and are derived.
                    If iIter < iCellBase Then
                        If aryString(iIter) <> "" Then bAdd = False
                    End If

                    'Store cell address into Cells array
                    If Not bAdd Then
                        ' VB's Or evaluates every operand, so GetCellId fills Row and Column
                        ' before they are tested; a result below 1 fails because Word table
                        ' indices start at 1.
                        If Not GetCellId(aryString(iIter), Cells(iIter).Row, Cells(iIter).Column) Or Cells(iIter).Row < 1 Or Cells(iIter).Column < 1 Then
                            Throw New ApplicationException("Syntax error. Failed to parse cell '" & aryString(iIter) & "'.")
                        End If

                        'Note:
                        'Don't adjust grouprange according to cell list, because grouprange is diff
                        'between table report and grid report!

                    Else
                        'If the cell address is not set, it means the data will fill into the next right or the below cell 
                        If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                            ' In row fill order the field goes one column to the right of the
                            ' previous field, otherwise one row below it. Example: a first field
                            ' at row 2, column 2 followed by two empty entries gives row 2,
                            ' columns 3 and 4 in row order, or rows 3 and 4 of column 2 in column
                            ' order.
                            Cells(iIter).Row = Cells(iIter - 1).Row
                            Cells(iIter).Column = Cells(iIter - 1).Column + 1
                        Else
                            Cells(iIter).Row = Cells(iIter - 1).Row + 1
                            Cells(iIter).Column = Cells(iIter - 1).Column
                        End If
                    End If
                    ' Every field starts as a non-group field here; ParseRange later reads
                    ' IsGroupField to leave group fields out of the default box.
                    IsGroupField(iIter) = False

                    ' Compared against the counts taken before the loop; for a derived address the
                    ' message shows the address built by GetCellAddress, since there is no entry
                    ' text to show.
                    If Cells(iIter).Row > iRowNum Or Cells(iIter).Column > iColNum Then
                        If aryString(iIter) = "" Then
                            aryString(iIter) = GetCellAddress(Cells(iIter).Row, Cells(iIter).Column)
                        End If
                        Throw New ApplicationException("The cell '" & aryString(iIter) & "' is out of the range of table.")
                    End If

                    'The format of cell, must be Format in VB code.
                    With Table.Cell(Cells(iIter).Row, Cells(iIter).Column)
                        ' When the cell holds a format, numeric fields also take their three
                        ' colors from the cell's range, and the text is then cleared so the
                        ' template format does not appear in the output; with no format the cell
                        ' text is left as it is.
                        Cells(iIter).Format = GetCellFormat(.Range.Text)
                        If Cells(iIter).Format <> "" Then
                            If Fields(iIter).Type = DataTypes.NumericType Then
                                GetCellColor(.Range, Cells(iIter).PColor, Cells(iIter).NColor, Cells(iIter).ZColor)
                            End If
                            .Range.Text = ""
                        End If
                    End With
                Next

            Catch ex As Exception
                ' Every failure, including the ApplicationExceptions thrown above, leaves as a
                ' plain Exception with this prefix, so a caller catching ApplicationException does
                ' not match it.
                Throw New Exception("Syntax error. Failed to parse cell list. " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds DefaultRange as the smallest box around the non-group field cells, then sets the
        ''' record-level range, the last entry of Range, either to that box or to RangeString after
        ''' checking that the string covers the box. Along the fill direction the parsed range also
        ''' replaces the box in DefaultRange, and the record range's begin row and column are saved
        ''' for later offset arithmetic.
        ''' </summary>
        Public Overrides Sub ParseRange()

            Dim i As Integer

            'Default value of cell address, for getting height of every group
            IsEntireRowOrColumn = False
            DefaultRange.BeginCell.Row = 0
            DefaultRange.BeginCell.Column = 0
            DefaultRange.EndCell.Row = 0
            DefaultRange.EndCell.Column = 0

            ' One entry per group level plus one for the record level, which takes the last index.
            ReDim Range(GroupString.Count)
            ReDim RangeBeginRow(GroupString.Count)
            ReDim RangeBeginColumn(GroupString.Count)

            'Get rectangle for default template
            For i = 0 To Fields.Count - 1
                ' The loop keeps the smallest begin and largest end row and column over the
                ' non-group fields; IsGroupField comes from ParseGroup, which Run calls before
                ' this method.
                If Not IsGroupField(i) Then

                    'Smallest top row
                    If DefaultRange.BeginCell.Row = 0 Or DefaultRange.BeginCell.Row > Cells(i).Row Then DefaultRange.BeginCell.Row = Cells(i).Row
                    'Largest bottom row
                    If DefaultRange.EndCell.Row = 0 Or DefaultRange.EndCell.Row < Cells(i).Row Then DefaultRange.EndCell.Row = Cells(i).Row
                    'Smallest left column
                    If DefaultRange.BeginCell.Column = 0 Or DefaultRange.BeginCell.Column > Cells(i).Column Then DefaultRange.BeginCell.Column = Cells(i).Column
                    'Largest right column
                    If DefaultRange.EndCell.Column = 0 Or DefaultRange.EndCell.Column < Cells(i).Column Then DefaultRange.EndCell.Column = Cells(i).Column

                End If
            Next

            ' Example: non-group cells in rows 3 and 4 and columns 2 to 5 give Height 2 and Width
            ' 4. When every field is a group field the corners stay 0 and both spans come out as
            ' 1.
            DefaultRange.Height = DefaultRange.EndCell.Row - DefaultRange.BeginCell.Row + 1
            DefaultRange.Width = DefaultRange.EndCell.Column - DefaultRange.BeginCell.Column + 1

            'Use default range of cell list address if rangestring is NOT defined
            If RangeString = "" Then
                ' Without a range string the record range is exactly the default box.
                Range(Range.Count - 1).BeginCell.Row = DefaultRange.BeginCell.Row
                Range(Range.Count - 1).BeginCell.Column = DefaultRange.BeginCell.Column
                'This is to support table report auto-grow range
                Range(Range.Count - 1).EndCell.Row = DefaultRange.EndCell.Row
                Range(Range.Count - 1).EndCell.Column = DefaultRange.EndCell.Column
                Range(Range.Count - 1).Height = DefaultRange.Height
                Range(Range.Count - 1).Width = DefaultRange.Width
            Else
                Dim rngTempBegin As CellStruct
                Dim rngTempEnd As CellStruct

                'Get the item range
                'TopLeft corner value should be less or equal than cell list and the BottomRight corner should be larger or
                'equal than cell list. 

                If Not GetRangeCellId(RangeString, rngTempBegin.Row, rngTempBegin.Column, rngTempEnd.Row, rngTempEnd.Column) Then
                    ' A False result from GetRangeCellId means the string could not be read as two
                    ' corners.
                    Throw New Exception("Syntax error. Failed to parse range '" & RangeString & "'. ")
                End If

                ' The parsed range must contain the default box. In row fill order an end column
                ' of 0 skips the width test, and in column fill order an end row of 0 skips the
                ' height test; VB's And binds tighter than Or, so the 0 test applies only to its
                ' own comparison. Example: a box of rows 3 to 4 and columns 2 to 5 accepts rows 2
                ' to 4 with columns 1 to 6, but rejects a range starting at row 4, since 4 > 3.
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    If rngTempBegin.Row > DefaultRange.BeginCell.Row Or rngTempBegin.Column > DefaultRange.BeginCell.Column _
                            Or rngTempEnd.Row < DefaultRange.EndCell.Row Or rngTempEnd.Column <> 0 And rngTempEnd.Column < DefaultRange.EndCell.Column Then
                        Throw New ApplicationException("The range or copyrange should be " & _
                                GetCellAddress(DefaultRange.BeginCell.Row, DefaultRange.BeginCell.Column) & _
                                ":" & GetCellAddress(DefaultRange.EndCell.Row, DefaultRange.EndCell.Column) & ".")
                    End If
                Else
                    If rngTempBegin.Row > DefaultRange.BeginCell.Row Or rngTempBegin.Column > DefaultRange.BeginCell.Column _
                        Or (rngTempEnd.Row <> 0 And rngTempEnd.Row < DefaultRange.EndCell.Row) _
                        Or rngTempEnd.Column < DefaultRange.EndCell.Column Then
                        Throw New ApplicationException("The range or copyrange should be " & _
                                GetCellAddress(DefaultRange.BeginCell.Row, DefaultRange.BeginCell.Column) & _
                                ":" & GetCellAddress(DefaultRange.EndCell.Row, DefaultRange.EndCell.Column) & ".")
                    End If
                End If

                ' The parsed corners become the record range as given, including a zero end that
                ' skipped its check above.
                Range(Range.Count - 1).BeginCell.Row = rngTempBegin.Row
                Range(Range.Count - 1).BeginCell.Column = rngTempBegin.Column
                Range(Range.Count - 1).EndCell.Row = rngTempEnd.Row
                Range(Range.Count - 1).EndCell.Column = rngTempEnd.Column

                ' Spans are recomputed from the parsed corners, e.g. rows 2 to 4 give Height 3.
                Range(Range.Count - 1).Height = Range(Range.Count - 1).EndCell.Row - Range(Range.Count - 1).BeginCell.Row + 1
                Range(Range.Count - 1).Width = Range(Range.Count - 1).EndCell.Column - Range(Range.Count - 1).BeginCell.Column + 1

                ' Set Value for DefaultRange
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    ' Only the dimension along the fill direction is replaced: rows in row order,
                    ' columns in column order; the other dimension keeps the field bounding box.
                    DefaultRange.BeginCell.Row = Range(Range.Count - 1).BeginCell.Row
                    DefaultRange.EndCell.Row = Range(Range.Count - 1).EndCell.Row
                    DefaultRange.Height = Range(Range.Count - 1).Height
                Else
                    DefaultRange.BeginCell.Column = Range(Range.Count - 1).BeginCell.Column
                    DefaultRange.EndCell.Column = Range(Range.Count - 1).EndCell.Column
                    DefaultRange.Width = Range(Range.Count - 1).Width
                End If

                ' Set Value for DefaultGroupRange
                DefaultGroupRange.BeginCell.Row = DefaultRange.BeginCell.Row
                ' DefaultGroupRange starts as a copy of DefaultRange; ParseGroupRange copies it
                ' again and widens it.
                DefaultGroupRange.BeginCell.Column = DefaultRange.BeginCell.Column
                DefaultGroupRange.EndCell.Row = DefaultRange.EndCell.Row
                DefaultGroupRange.EndCell.Column = DefaultRange.EndCell.Column
                DefaultGroupRange.Height = DefaultRange.Height
                DefaultGroupRange.Width = DefaultRange.Width

                'Check if IsEntireRowOrColumn
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    ' The test looks only at the characters of the string: no letters at all in
                    ' row fill order, or no digits at all in column fill order, sets
                    ' IsEntireRowOrColumn.
                    If Regex.IsMatch(RangeString, "[a-zA-Z]") = False Then IsEntireRowOrColumn = True
                Else
                    If Regex.IsMatch(RangeString, "\d") = False Then
                        IsEntireRowOrColumn = True
                    End If
                End If
            End If
            'prepare datas for table of default template
            'not include datas group
            RangeBeginRow(Range.Count - 1) = Range(Range.Count - 1).BeginCell.Row
            ' Saved whether or not a range string was given, so ParseGroupRange and the fill steps
            ' have the record level's parsed position.
            RangeBeginColumn(Range.Count - 1) = Range(Range.Count - 1).BeginCell.Column
        End Sub

        ''' <summary>
        ''' Builds the range of each group level from the inside out and decides whether the buffer
        ''' path can be used. Each level starts from the range of the level inside it and is widened
        ''' to cover its own group fields; a group range string, when given, must contain that box
        ''' and then replaces it. Finally every level is compared with level 0 along the fill
        ''' direction to set IsSameInsertRange.
        ''' </summary>
        Public Overrides Sub ParseGroupRange()

            Dim i As Integer
            Dim k As Integer
            Dim rngTemp As RangeStruct

            ' Reset so a result from an earlier call does not carry over into the early exit
            ' below.
            IsSameInsertRange = True

            'Set Value for default template
            DefaultGroupRange.BeginCell.Row = DefaultRange.BeginCell.Row
            DefaultGroupRange.BeginCell.Column = DefaultRange.BeginCell.Column
            DefaultGroupRange.EndCell.Row = DefaultRange.EndCell.Row
            DefaultGroupRange.EndCell.Column = DefaultRange.EndCell.Column
            ' Spans are recomputed from the copied corners rather than copied from DefaultRange.
            DefaultGroupRange.Height = DefaultGroupRange.EndCell.Row - DefaultGroupRange.BeginCell.Row + 1
            DefaultGroupRange.Width = DefaultGroupRange.EndCell.Column - DefaultGroupRange.BeginCell.Column + 1

            ' With no groups, Range holds only the record range and there is nothing further to
            ' build.
            If GroupString.Count = 0 Then Exit Sub


            'if GroupRange less than GroupString
            If GroupRangeString.Count < GroupString.Count Then
                ' Padding the array lets every level be indexed; the added entries are Nothing,
                ' which VB compares equal to "", so those levels have no group range string.
                ReDim Preserve GroupRangeString(GroupString.Count - 1)
            End If

            'Adjust DefaultGroupRange
            For i = 0 To Fields.Count - 1
                'Set Value for DefaultGroupRange begin and end cell
                If DefaultGroupRange.BeginCell.Row = 0 Or DefaultGroupRange.BeginCell.Row > Cells(i).Row Then DefaultGroupRange.BeginCell.Row = Cells(i).Row
                If DefaultGroupRange.EndCell.Row = 0 Or DefaultGroupRange.EndCell.Row < Cells(i).Row Then DefaultGroupRange.EndCell.Row = Cells(i).Row
                If DefaultGroupRange.BeginCell.Column = 0 Or DefaultGroupRange.BeginCell.Column > Cells(i).Column Then DefaultGroupRange.BeginCell.Column = Cells(i).Column
                If DefaultGroupRange.EndCell.Column = 0 Or DefaultGroupRange.EndCell.Column < Cells(i).Column Then DefaultGroupRange.EndCell.Column = Cells(i).Column
            Next
            ' At this point the box covers DefaultRange and the cell of every field, group fields
            ' included.
            DefaultGroupRange.Height = DefaultGroupRange.EndCell.Row - DefaultGroupRange.BeginCell.Row + 1
            DefaultGroupRange.Width = DefaultGroupRange.EndCell.Column - DefaultGroupRange.BeginCell.Column + 1

            ' Walking from the innermost group level out to level 0 means each level starts from
            ' the finished range of the level inside it, so an outer range contains the inner one.
            ' Example: a record range of rows 5 to 6 and a level-1 field at row 4 give level 1
            ' rows 4 to 6; a level-0 field at row 3 then gives level 0 rows 3 to 6.
            For i = Range.Count - 2 To 0 Step -1
                'Start every range from the range of the next level
                Range(i).BeginCell.Row = Range(i + 1).BeginCell.Row
                Range(i).EndCell.Row = Range(i + 1).EndCell.Row
                Range(i).BeginCell.Column = Range(i + 1).BeginCell.Column
                Range(i).EndCell.Column = Range(i + 1).EndCell.Column

                'Set Value for GroupField cell begin and end rowcolumn
                For k = 0 To Groups(i).Fields.Count - 1
                    ' Groups(i).Fields(k).Index maps the group's field to its slot in Cells; the
                    ' start values come from the inner level, so the zero tests matter only when
                    ' that range was unset.
                    If Range(i).BeginCell.Row = 0 Or Range(i).BeginCell.Row > Cells(Groups(i).Fields(k).Index).Row Then Range(i).BeginCell.Row = Cells(Groups(i).Fields(k).Index).Row
                    If Range(i).EndCell.Row = 0 Or Range(i).EndCell.Row < Cells(Groups(i).Fields(k).Index).Row Then Range(i).EndCell.Row = Cells(Groups(i).Fields(k).Index).Row
                    If Range(i).BeginCell.Column = 0 Or Range(i).BeginCell.Column > Cells(Groups(i).Fields(k).Index).Column Then Range(i).BeginCell.Column = Cells(Groups(i).Fields(k).Index).Column
                    If Range(i).EndCell.Column = 0 Or Range(i).EndCell.Column < Cells(Groups(i).Fields(k).Index).Column Then Range(i).EndCell.Column = Cells(Groups(i).Fields(k).Index).Column
                Next

                ' Set Value for rangeHeight and rangeWidth
                Range(i).Height = Range(i).EndCell.Row - Range(i).BeginCell.Row + 1
                ' Spans of the computed box, e.g. rows 3 to 6 give Height 4.
                Range(i).Width = Range(i).EndCell.Column - Range(i).BeginCell.Column + 1


                'Group range
                'Syntax check
                If GroupRangeString(i) <> "" Then
                    ' Same syntax and containment rules as the range string in ParseRange,
                    ' measured against the box just computed for this level.
                    If Not GetRangeCellId(GroupRangeString(i), rngTemp.BeginCell.Row, rngTemp.BeginCell.Column, rngTemp.EndCell.Row, rngTemp.EndCell.Column) Then
                        Throw New ApplicationException("Syntax error. Failed to parse grouprange '" & GroupRangeString(i) & "'.")
                    End If

                    ' Example: a computed box of rows 3 to 6 rejects a group range starting at row
                    ' 4; in row fill order an end column of 0 skips the width test, and in column
                    ' order an end row of 0 skips the height test.
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        If rngTemp.BeginCell.Row > Range(i).BeginCell.Row Or rngTemp.BeginCell.Column > Range(i).BeginCell.Column _
                            Or rngTemp.EndCell.Row < Range(i).EndCell.Row Or rngTemp.EndCell.Column <> 0 And rngTemp.EndCell.Column < Range(i).EndCell.Column Then
                            Throw New ApplicationException("The grouprange of group" & i + 1 & " should be " & _
                                GetCellAddress(Range(i).BeginCell.Row, Range(i).BeginCell.Column) & _
                                ":" & GetCellAddress(Range(i).EndCell.Row, Range(i).EndCell.Column) & ".")
                        End If
                    Else
                        If rngTemp.BeginCell.Row > Range(i).BeginCell.Row Or rngTemp.BeginCell.Column > Range(i).BeginCell.Column _
                            Or (rngTemp.EndCell.Row <> 0 And rngTemp.EndCell.Row < Range(i).EndCell.Row) _
                            Or rngTemp.EndCell.Column < Range(i).EndCell.Column Then
                            Throw New ApplicationException("The grouprange of group" & i + 1 & " should be " & _
                                GetCellAddress(Range(i).BeginCell.Row, Range(i).BeginCell.Column) & _
                                ":" & GetCellAddress(Range(i).EndCell.Row, Range(i).EndCell.Column) & ".")
                        End If
                    End If

                    ' A valid group range string replaces the computed box entirely, so the level
                    ' may span more than its group's cells.
                    Range(i).BeginCell.Row = rngTemp.BeginCell.Row
                    Range(i).EndCell.Row = rngTemp.EndCell.Row
                    Range(i).BeginCell.Column = rngTemp.BeginCell.Column
                    Range(i).EndCell.Column = rngTemp.EndCell.Column

                    Range(i).Height = Range(i).EndCell.Row - Range(i).BeginCell.Row + 1
                    Range(i).Width = Range(i).EndCell.Column - Range(i).BeginCell.Column + 1

                End If

                'Check if IsEntireRowOrColumn for group range
                If IsEntireRowOrColumn = False And GroupRangeString(i) <> "" Then
                    ' Only tested while the flag is still False, by the same character rule as in
                    ' ParseRange.
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        If Regex.IsMatch(GroupRangeString(i), "[a-zA-Z]") = False Then IsEntireRowOrColumn = True
                    Else
                        If Regex.IsMatch(GroupRangeString(i), "\d") = False Then IsEntireRowOrColumn = True
                    End If
                End If
                ' The begin position of each group level is saved after any group range string has
                ' been applied.
                RangeBeginRow(i) = Range(i).BeginCell.Row
                RangeBeginColumn(i) = Range(i).BeginCell.Column

            Next

            ' Set Value for DefaultGroupRange
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                ' Along the fill direction DefaultGroupRange takes the outermost group range; the
                ' other dimension keeps the box over all field cells.
                DefaultGroupRange.BeginCell.Row = Range(0).BeginCell.Row
                DefaultGroupRange.EndCell.Row = Range(0).EndCell.Row
                DefaultGroupRange.Height = Range(0).Height
            Else
                DefaultGroupRange.BeginCell.Column = Range(0).BeginCell.Column
                DefaultGroupRange.EndCell.Column = Range(0).EndCell.Column
                DefaultGroupRange.Width = Range(0).Width
            End If

            'Checking if all group ranges are same
            IsSameInsertRange = True
            ' Every level, the record level included, is compared with level 0, by rows in row
            ' fill order and by columns otherwise. Example: level 0 at rows 3 to 6 and a record
            ' range at rows 5 to 6 differ, so the per-record path is used.
            For i = 1 To Range.Count - 1
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    'Check same height
                    If Range(0).BeginCell.Row <> Range(i).BeginCell.Row _
                        Or Range(0).EndCell.Row <> Range(i).EndCell.Row _
                            Then
                        IsSameInsertRange = False
                        ' RangeCount drops to 1; a fixed table report cannot use the per-record
                        ' path, so the mismatch is an error there, while other report types stop
                        ' at the first mismatch.
                        RangeCount = 1
                        If ReportType = ReportTypes.FixTableReport Then
                            Throw New ApplicationException("The grouprange of groups should be same as the range in the fix table report.")
                        Else
                            Exit For
                        End If
                    End If
                Else
                    'Check same width
                    If Range(0).BeginCell.Column <> Range(i).BeginCell.Column _
                        Or Range(0).EndCell.Column <> Range(i).EndCell.Column Then
                        IsSameInsertRange = False
                        RangeCount = 1
                        If ReportType = ReportTypes.FixTableReport Then
                            Throw New ApplicationException("The grouprange of groups should be same as the range in the fix table report.")
                        Else
                            Exit For
                        End If
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Runs the base image parsing first, then for each image field reads its image settings
        ''' from the cell format saved by ParseCellList into ImageFormat and clears that cell's
        ''' text. Run calls this after ParseCellList, which is what fills Cells(i).Format.
        ''' </summary>
        Private Sub ParseImageList()

            MyBase.ParseImageList()

            'Get the image format of every image field from the format of its cell
            Try
                For i As Int16 = 0 To Fields.Count - 1
                    If IsImageField(i) Then
                        ParseImageFormat(Cells(i).Format, 1, ImageFormat(i))
                        Table.Cell(Cells(i).Row, Cells(i).Column).Range.Text = ""
                    End If
                Next
            Catch ex As Exception
                Throw New Exception("Syntax error. Failed to parse image. " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Makes room for the buffered records on the buffer path. In row fill order with more
        ''' records than RangeCount, a grid report either pastes copies of level 0's rows or inserts
        ''' empty rows; with fewer records it deletes the unused rows. Column fill order does the
        ''' same with columns. Only grid reports change the table here.
        ''' </summary>
        Private Sub AdjustRange()

            Dim iHeight As Integer
            Dim iStart As Integer
            Dim iIter As Integer

            Dim iWidth As Integer
            Dim iStartCol As Integer
            Dim iIterCol As Integer

            'Expand/compress the range
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                'Number of insert "rows" for the first column(group)
                If RecordCountInBuffer > RangeCount Then
                    If ReadFinished Then
                        ' Example with Range(0).Height 2, RangeCount 1 and 5 buffered records: the
                        ' last buffer needs 2 * (5 - 1) = 8 rows, while an earlier buffer gets 2 *
                        ' 5 = 10, leaving one empty range past the filled records for ChangeRange
                        ' to move onto for the next buffer.
                        iHeight = Range(0).Height * (RecordCountInBuffer - RangeCount)
                    Else
                        iHeight = Range(0).Height * RecordCountInBuffer
                    End If

                    If ReportType = ReportTypes.GridReport Then
                        'ONLY in Grid Report, if CopyRange is true, then copy and paste the rows with datas 
                        'Else insert empty rows
                        If IsCopyRange Then

                            ' A single record needs no copy, because the template range itself
                            ' receives it.
                            If RecordCountInBuffer > 1 Then
                                'Copy the rows with data
                                Dim objSelection As Word.Selection
                                objSelection = wrf.Application.Selection

                                With objSelection
                                    ' The selection runs from the first to the last row of level
                                    ' 0's range and SelectRow extends it to whole rows; Copy puts
                                    ' them on the clipboard with their content and formatting. The
                                    ' selection then collapses to the start of the range's first
                                    ' cell, and each Paste inserts one more copy there,
                                    ' RecordCountInBuffer - RangeCount times rather than iHeight.
                                    .SetRange(Table.Rows(Range(0).BeginCell.Row).Range.Start, Table.Rows(Range(0).EndCell.Row).Range.End)
                                    .SelectRow()
                                    .Copy()
                                    iStart = Table.Cell(Range(0).BeginCell.Row, 1).Range.Start
                                    .SetRange(iStart, iStart)
                                    'Paste datarows
                                    For iIter = 1 To RecordCountInBuffer - RangeCount
                                        .Paste()
                                    Next
                                End With
                            End If
                        Else
                            Dim objSelection As Word.Selection
                            objSelection = wrf.Application.Selection

                            ' Inserting below the last range row with one call adds all iHeight
                            ' empty rows at once.
                            Table.Cell(Range(0).EndCell.Row, 1).Select()
                            With objSelection
                                .InsertRowsBelow(iHeight)
                            End With
                        End If
                    End If
                ElseIf ReportType = ReportTypes.GridReport AndAlso RecordCountInBuffer < RangeCount Then
                    If RecordCount = RecordCountInBuffer Then
                        ' RecordCount equals RecordCountInBuffer when every record read so far is
                        ' in this buffer. Example: RangeCount 3, Height 2 and one record delete 2
                        ' * (3 - 1) = 4 rows; with no records the IIf counts one, so the same 4
                        ' rows go and one range is left for ProcessNoData.
                        iHeight = Range(0).Height * (RangeCount - IIf(RecordCountInBuffer = 0, 1, RecordCountInBuffer))
                    Else
                        iHeight = Range(0).Height * (RangeCount - RecordCountInBuffer)
                    End If

                    If iHeight > 0 Then
                        For iIter = 1 To iHeight
                            ' Deleting at the same row index each time removes consecutive rows,
                            ' because every deletion moves the rows below it up.
                            Table.Cell(Range(0).BeginCell.Row, 1).Delete(Word.WdDeleteCells.wdDeleteCellsEntireRow)
                        Next
                    End If
                End If
            Else
                'Number of insert "columns" for the first column(group)
                If RecordCountInBuffer > RangeCount Then
                    If ReadFinished Then
                        iWidth = Range(0).Width * (RecordCountInBuffer - RangeCount)
                    Else
                        iWidth = Range(0).Width * RecordCountInBuffer
                    End If

                    'Copy a range of data
                    If ReportType = ReportTypes.GridReport Then
                        Dim objSelection As Word.Selection
                        objSelection = wrf.Application.Selection

                        'Select the columns from the begin column to the end column of the range
                        objSelection.SetRange(Table.Cell(1, Range(0).BeginCell.Column).Range.Start, Table.Cell(1, Range(0).EndCell.Column).Range.End)
                        objSelection.SelectColumn()
                        objSelection.Copy()

                        If IsCopyRange Then
                            If RecordCountInBuffer > 1 Then
                                iStartCol = Table.Cell(1, Range(0).BeginCell.Column).Range.Start
                                objSelection.SetRange(iStartCol, iStartCol)
                                For iIterCol = 1 To RecordCountInBuffer - RangeCount
                                    objSelection.Paste()
                                Next
                            End If
                        Else
                            Table.Cell(1, Range(0).EndCell.Column).Select()
                            ' InsertColumnsRight is called once per column, iWidth times.
                            For iIterCol = 1 To iWidth
                                objSelection.InsertColumnsRight()
                            Next
                        End If

                    End If
                ElseIf ReportType = ReportTypes.GridReport AndAlso RecordCountInBuffer < RangeCount Then
                    If RecordCount = RecordCountInBuffer Then
                        ' Same rule as for rows: when all records read so far are in this buffer,
                        ' an empty buffer counts as one record, keeping one range of columns.
                        iWidth = Range(0).Width * (RangeCount - IIf(RecordCountInBuffer = 0, 1, RecordCountInBuffer))
                    Else
                        iWidth = Range(0).Width * (RangeCount - RecordCountInBuffer)
                    End If
                    For iIterCol = 1 To iWidth
                        ' Same-index deletion removes consecutive columns.
                        Table.Cell(1, Range(0).BeginCell.Column).Delete(Word.WdDeleteCells.wdDeleteCellsEntireColumn)
                    Next
                End If
            End If

        End Sub

        ''' <summary>
        ''' Makes room in the table for record i on the per-record path and moves the ranges onto
        ''' it. The level that changes is DataGroupLevel(i); that level's rows (or columns) are
        ''' either copied from a source position and pasted, or inserted empty below the level's
        ''' current end. The level then moves onto the new rows, outer levels move down by its
        ''' height, and inner levels are placed at their old offsets inside it.
        ''' </summary>
        Private Sub AddOneGroupRange(ByVal i As Integer)

            'group range is not a constant, it will grow with the data
            'for adjust group range iteratively, it need define a variable to store the original initialize group range

            Dim rngGTemp(GroupString.Count) As RangeStruct
            Dim iNewStartLine(GroupString.Count) As Integer
            Dim iNewStartColumn(GroupString.Count) As Integer
            Dim iStart As Integer
            Dim iIter As Int16

            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                For iIter = 0 To Range.Count - 1
                    rngGTemp(iIter).BeginCell.Row = Range(iIter).BeginCell.Row
                    rngGTemp(iIter).EndCell.Row = Range(iIter).EndCell.Row
                    ' Example for later records: RangeBeginRow of 3 for level 0 and 5 for level 1,
                    ' with level 0 now ending at row 20, gives a level-1 source row of 20 + 1 + 5
                    ' - 3 = 23.
                    If i = 0 Then
                        iNewStartLine(iIter) = RangeBeginRow(iIter)
                    Else
                        ' For the first record the source is the template at its original rows.
                        ' Afterwards it is the row after the outermost range plus the level's
                        ' offset from the outermost range's original begin row.
                        iNewStartLine(iIter) = Range(0).EndCell.Row + 1 + RangeBeginRow(iIter) - RangeBeginRow(0)
                    End If

                Next

                With wrf.Application.Selection

                    If IsCopyRange Then
                        ' Copies whole rows, as many as the changing level's Height, starting at
                        ' its source row.
                        .SetRange(Table.Rows(iNewStartLine(DataGroupLevel(i))).Range.Start, Table.Rows(iNewStartLine(DataGroupLevel(i)) + Range(DataGroupLevel(i)).Height - 1).Range.End)
                        .SelectRow()
                        .Copy()
                        'Paste the group range on the new position
                        If i = 0 Then
                            ' The first record pastes at the level's begin row; later ones paste
                            ' just below the level's current end.
                            iStart = Table.Cell(Range(DataGroupLevel(i)).BeginCell.Row, 1).Range.Start
                        Else
                            iStart = Table.Cell(Range(DataGroupLevel(i)).EndCell.Row + 1, 1).Range.Start
                        End If
                        ' Pasting through a collapsed document range leaves the selection where it
                        ' is.
                        wrf.Document.Range(iStart, iStart).Paste()
                    Else
                        ' In insert mode empty rows, one range high, are added below the level's
                        ' current end.
                        Table.Cell(Range(DataGroupLevel(i)).EndCell.Row, 1).Select()
                        .InsertRowsBelow(Range(DataGroupLevel(i)).Height)
                    End If

                End With

                'Move the range of this level to the new rows
                If IsCopyRange = False Or i > 0 Then
                    ' For the first record in copy mode the copy was pasted at the level's begin
                    ' row and the addresses are left as they are. Otherwise the level moves onto
                    ' the new rows: level rows 5 to 6 with Height 2 become rows 7 to 8.
                    Range(DataGroupLevel(i)).BeginCell.Row = Range(DataGroupLevel(i)).EndCell.Row + 1
                    Range(DataGroupLevel(i)).EndCell.Row = Range(DataGroupLevel(i)).BeginCell.Row + Range(DataGroupLevel(i)).Height - 1

                    'Move the ranges of the upper levels down by the inserted height
                    For iIter = DataGroupLevel(i) - 1 To 0 Step -1
                        ' Both ends of each outer level move by the changing level's height, so
                        ' the outer range keeps its own height.
                        Range(iIter).BeginCell.Row += Range(DataGroupLevel(i)).Height
                        Range(iIter).EndCell.Row += Range(DataGroupLevel(i)).Height
                    Next
                    'Keep the ranges of the lower levels at their original offset
                    For iIter = DataGroupLevel(i) + 1 To Range.Count - 1
                        ' An inner level keeps its old distance from the level just outside it.
                        ' Example: old begin rows 7 and 5 and a new outer begin of 9 give 7 - 5 +
                        ' 9 = 11.
                        Range(iIter).BeginCell.Row = rngGTemp(iIter).BeginCell.Row - rngGTemp(iIter - 1).BeginCell.Row + Range(iIter - 1).BeginCell.Row
                        Range(iIter).EndCell.Row = Range(iIter).BeginCell.Row + Range(iIter).Height - 1
                    Next
                End If

            Else
                ' Column counterpart of the row steps above, using RangeBeginColumn, Width and
                ' whole columns.
                For iIter = 0 To Range.Count - 1
                    rngGTemp(iIter).BeginCell.Column = Range(iIter).BeginCell.Column
                    rngGTemp(iIter).EndCell.Column = Range(iIter).EndCell.Column
                    If i = 0 Then
                        iNewStartColumn(iIter) = RangeBeginColumn(iIter)
                    Else
                        iNewStartColumn(iIter) = Range(0).EndCell.Column + 1 + RangeBeginColumn(iIter) - RangeBeginColumn(0)
                    End If
                Next

                With wrf.Application.Selection

                    If IsCopyRange Then
                        .SetRange(Table.Cell(1, iNewStartColumn(DataGroupLevel(i))).Range.Start, Table.Cell(1, iNewStartColumn(DataGroupLevel(i)) + Range(DataGroupLevel(i)).Width - 1).Range.End)
                        .SelectColumn()
                        .Copy()
                        If i = 0 Then
                            iStart = Table.Cell(1, Range(DataGroupLevel(i)).BeginCell.Column).Range.Start
                        Else
                            iStart = Table.Cell(1, Range(DataGroupLevel(i)).EndCell.Column + 1).Range.Start
                        End If
                        wrf.Document.Range(iStart, iStart).Paste()
                    Else
                        Table.Cell(1, Range(DataGroupLevel(i)).EndCell.Column).Select()
                        ' InsertColumnsRight adds one column per call, so it is called Width
                        ' times.
                        For iIter = 1 To Range(DataGroupLevel(i)).Width
                            .InsertColumnsRight()
                        Next
                    End If

                End With

                ' Same move rules as for rows, applied to columns.
                If IsCopyRange = False Or i > 0 Then
                    'Move the range of this level to the new columns
                    Range(DataGroupLevel(i)).BeginCell.Column = Range(DataGroupLevel(i)).EndCell.Column + 1
                    Range(DataGroupLevel(i)).EndCell.Column = Range(DataGroupLevel(i)).BeginCell.Column + Range(DataGroupLevel(i)).Width - 1

                    For iIter = DataGroupLevel(i) - 1 To 0 Step -1
                        Range(iIter).BeginCell.Column += Range(DataGroupLevel(i)).Width
                        Range(iIter).EndCell.Column += Range(DataGroupLevel(i)).Width
                    Next

                    For iIter = DataGroupLevel(i) + 1 To Range.Count - 1

                        Range(iIter).BeginCell.Column = rngGTemp(iIter).BeginCell.Column - rngGTemp(iIter - 1).BeginCell.Column + Range(iIter - 1).BeginCell.Column
                        Range(iIter).EndCell.Column = Range(iIter).BeginCell.Column + Range(iIter).Width - 1
                    Next
                End If
            End If

        End Sub

        ''' <summary>
        ''' Runs after a buffer has been filled on the buffer path. If more records are to come,
        ''' every range, DefaultGroupRange, every field cell and every default cell moves past the
        ''' filled records, so the next buffer starts at the spare range AdjustRange left. After the
        ''' last buffer nothing moves.
        ''' </summary>
        Private Sub ChangeRange()

            Dim iIter As Integer
            Dim i As Int16

            If Not ReadFinished Then

                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    For i = 0 To Range.Count - 1
                        ' Each range moves by its own span times the record count; the cells move
                        ' by level 0's span. Example: 5 records and Height 2 move a cell at row 3
                        ' to row 13.
                        Range(i).BeginCell.Row += RecordCountInBuffer * Range(i).Height
                        Range(i).EndCell.Row = Range(i).BeginCell.Row + Range(i).Height - 1
                    Next

                    DefaultGroupRange.BeginCell.Row += RecordCountInBuffer * DefaultGroupRange.Height
                    DefaultGroupRange.EndCell.Row = DefaultGroupRange.BeginCell.Row + DefaultGroupRange.Height - 1

                    For iIter = 0 To Fields.Count - 1
                        Cells(iIter).Row += RecordCountInBuffer * Range(0).Height
                    Next iIter

                    For iIter = 0 To DefaultCells.Count - 1
                        DefaultCells(iIter).Row += RecordCountInBuffer * Range(0).Height
                    Next
                Else
                    For i = 0 To Range.Count - 1
                        Range(i).BeginCell.Column += RecordCountInBuffer * Range(i).Width
                        Range(i).EndCell.Column = Range(i).BeginCell.Column + Range(i).Width - 1
                    Next

                    DefaultGroupRange.BeginCell.Column += RecordCountInBuffer * DefaultGroupRange.Width
                    DefaultGroupRange.EndCell.Column = DefaultGroupRange.BeginCell.Column + DefaultGroupRange.Width - 1

                    For iIter = 0 To Fields.Count - 1
                        Cells(iIter).Column += RecordCountInBuffer * Range(0).Width
                    Next iIter

                    For iIter = 0 To DefaultCells.Count - 1
                        DefaultCells(iIter).Column += RecordCountInBuffer * Range(0).Width
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' In row fill order, sets PageBreakBefore on the first paragraph of the first cell of
        ''' every PageBreakByRecord-th record, counted from the record range's parsed begin row.
        ''' Example: begin row 3, Height 2 and a break every 10 records mark rows 23, 43 and so on.
        ''' The value -1 is True for the COM property.
        ''' </summary>
        Private Sub AddAllPageBreakByRecord()

            'Must be added before filling data, otherwise the data is broken
            Dim i As Integer
            Dim iPageBreakCellStart As Integer

            If PageBreakByRecord > 0 Then
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    For i = PageBreakByRecord To RecordCount Step PageBreakByRecord
                        iPageBreakCellStart = Table.Cell(RangeBeginRow(Range.Count - 1) + i * Range(Range.Count - 1).Height, 1).Range.Start
                        wrf.Document.Range(iPageBreakCellStart, iPageBreakCellStart).Paragraphs(1).PageBreakBefore = -1
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handles page breaks for one record on the per-record path. A group break counts groups
        ''' at the level PageBreakGroupLevel names (one-based, hence the -1); a record break fires
        ''' when the record counter reaches PageBreakByRecord. Breaks go at the first row of the
        ''' changing level's range and only in row fill order; in column order the counters still
        ''' advance.
        ''' </summary>
        Private Sub AddOnePageBreak(ByVal i As Integer)

            Dim iStart As Integer

            If PageBreakByGroup > 0 AndAlso PageBreakGroupLevel - 1 = DataGroupLevel(i) Then
                ' Mod is reached only when PageBreakByGroup is above zero, so it never divides by
                ' zero. Example: with PageBreakByGroup 2 the break fires at counter values 2, 4
                ' and so on; the record counter restarts so record breaks count from the new
                ' group.
                If GroupCounterForPageBreak > 0 And GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        iStart = Table.Cell(Range(DataGroupLevel(i)).BeginCell.Row, 1).Range.Start
                        wrf.Document.Range(iStart, iStart).Paragraphs(1).PageBreakBefore = -1
                    End If
                    RecordCounterForPageBreak = 0
                End If
                GroupCounterForPageBreak += 1
            End If

            If PageBreakByRecord > 0 Then
                ' Example: with PageBreakByRecord 3 the break fires when the counter is 3; the
                ' counter then goes to 0 and straight to 1 for this record, so the next break
                ' comes three records later.
                If RecordCounterForPageBreak > 0 And RecordCounterForPageBreak = PageBreakByRecord Then
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        iStart = Table.Cell(Range(DataGroupLevel(i)).BeginCell.Row, 1).Range.Start
                        wrf.Document.Range(iStart, iStart).Paragraphs(1).PageBreakBefore = -1
                    End If
                    RecordCounterForPageBreak = 0
                End If
                RecordCounterForPageBreak += 1
            End If

        End Sub

        ''' <summary>
        ''' Buffer-path counterpart of AddOnePageBreak, run before FillData in Run. It walks the
        ''' buffered records from level 0's begin row in steps of its Height and applies the same
        ''' group and record counting to each, placing breaks only in row fill order.
        ''' </summary>
        Private Sub AddPageBreak()

            Dim j As Integer
            Dim iStart As Integer
            Dim iStartRow As Integer

            'AddPageBreak is called after the rows of the buffered records are inserted.
            If PageBreakByRecord > 0 Or PageBreakByGroup > 0 Then
                If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                    ' Add page break for pagebreak
                    iStartRow = Range(0).BeginCell.Row
                    For j = 0 To RecordCountInBuffer - 1
                        If PageBreakByGroup > 0 AndAlso PageBreakGroupLevel - 1 = DataGroupLevel(j) Then
                            If GroupCounterForPageBreak > 0 And GroupCounterForPageBreak Mod PageBreakByGroup = 0 Then
                                ' The break goes on the first paragraph of the record's first row,
                                ' column 1.
                                iStart = Table.Cell(iStartRow, 1).Range.Start
                                wrf.Document.Range(iStart, iStart).Paragraphs(1).PageBreakBefore = -1
                                RecordCounterForPageBreak = 0
                            End If
                            GroupCounterForPageBreak += 1
                        End If

                        If PageBreakByRecord > 0 Then
                            If RecordCounterForPageBreak > 0 And RecordCounterForPageBreak = PageBreakByRecord Then
                                iStart = Table.Cell(iStartRow, 1).Range.Start
                                wrf.Document.Range(iStart, iStart).Paragraphs(1).PageBreakBefore = -1
                                RecordCounterForPageBreak = 0
                            End If
                            RecordCounterForPageBreak += 1
                        End If
                        ' Example: begin row 3 and Height 2 put records 0, 1 and 2 at rows 3, 5
                        ' and 7.
                        iStartRow += Range(0).Height
                    Next
                End If
            End If

        End Sub

        ''' <summary>
        ''' Final step of Run. With no records, a grid report removes level 0's range or deletes the
        ''' whole table, as NoDataAction says; other report types keep the table as it is. With
        ''' records, "Process complete." is logged only outside window mode and when a log interval
        ''' is set.
        ''' </summary>
        Private Sub ProcessNoData()

            Dim j As Integer
            Dim iTempPos As Integer

            If RecordCount = 0 Then
                'Delete datarange
                If ReportType = ReportTypes.GridReport Then
                    If NoDataAction = NoDataActions.DeleteRange Then
                        'Delete the cells when no data
                        If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                            ' The loop runs once per row of the range and deletes the row at the
                            ' begin row each time, so the range's rows go one after another.
                            For j = Range(0).BeginCell.Row To Range(0).EndCell.Row
                                Table.Cell(Range(0).BeginCell.Row, 1).Delete(Word.WdDeleteCells.wdDeleteCellsEntireRow)
                            Next
                        Else
                            For iTempPos = Range(0).BeginCell.Column To Range(0).EndCell.Column
                                ' Column counterpart: deleting at the begin column once per column
                                ' of the range.
                                Table.Cell(1, Range(0).BeginCell.Column).Delete(Word.WdDeleteCells.wdDeleteCellsEntireColumn)
                            Next
                        End If
                    ElseIf NoDataAction = NoDataActions.DeleteTable Then
                        'Delete the complete table for no data
                        Table.Delete()
                    End If
                End If
            Else
                'Note: "Process complete." is not shown in window mode
                If Not isInWinMode Then
                    ' RecordIntervalInLog stays 0 when no interval was configured, and then
                    ' nothing is logged here.
                    If RecordIntervalInLog > 0 Then
                        wrf.WriteLog(wrf.LogWriter, "Process complete.", True)
                    End If
                End If
            End If


        End Sub


        ''' <summary>
        ''' Puts one picture into a table cell. The name is trimmed; an empty name adds nothing, and
        ''' a name that is not a URL is combined with TemplateFolder. A negative width or height
        ''' means that size is not set: one size set keeps the aspect ratio, both set fixes both,
        ''' neither keeps the picture's own size. Inline wrapping adds an inline shape in the cell's
        ''' range; other wrap types add a floating shape anchored there.
        ''' </summary>
        Private Sub AddImageFileInCell(ByRef wdCell As Word.Cell, ByVal strImageFileName As String, ByVal imfFormat As ImageFormatStruct)

            Dim objInLineShape As Word.InlineShape
            Dim objShape As Word.Shape

            Try
                strImageFileName = Trim(strImageFileName)

                If strImageFileName <> "" Then
                    'Add the image into document
                    If IsURL(strImageFileName) Then
                        'URLs are used as they are
                    Else
                        'Relative to absolute path only for local file
                        strImageFileName = My.Computer.FileSystem.CombinePath(TemplateFolder, strImageFileName)
                    End If

                    'Adjust the width and height of image according to stretch configuration
                    If imfFormat.Stretch = True Then
                        With wdCell
                            ' Stretch fills the cell's inner area. Example: a cell 100 points wide
                            ' with 5 points of padding on each side gives a width of 90.
                            imfFormat.Width = .Width - .LeftPadding - .RightPadding
                            imfFormat.Height = .Height - .TopPadding - .BottomPadding
                        End With
                    End If

                    ' Inline wrapping takes the InlineShapes path; every other value becomes the
                    ' floating shape's WrapFormat.Type.
                    If imfFormat.Type = Word.WdWrapType.wdWrapInline Then
                        ' AddPicture with LinkToFile False and SaveWithDocument True stores the
                        ' picture in the document instead of linking to the file.
                        objInLineShape = wrf.Document.InlineShapes.AddPicture(strImageFileName, False, True, wdCell.Range)
                        With objInLineShape
                            If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Height = imfFormat.Height
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Width = imfFormat.Width
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height >= 0 Then
                                .Width = imfFormat.Width
                                .Height = imfFormat.Height
                            End If
                        End With
                    Else
                        If imfFormat.Width < 0 Or imfFormat.Height < 0 Then
                            ' Width and height are passed to AddPicture only when both are set;
                            ' when one is missing the picture is added at its own size and resized
                            ' below.
                            objShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , , , wdCell.Range)
                        Else
                            objShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , imfFormat.Width, _
                                    imfFormat.Height, wdCell.Range)
                        End If
                        With objShape
                            If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Height = imfFormat.Height
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Width = imfFormat.Width
                            End If
                            ' Applied after the size has been set.
                            .WrapFormat.Type = imfFormat.Type
                        End With
                    End If
                End If

            Catch ex As Exception
                ' Failures are written to the log when a log writer exists and shown as "#Error";
                ' filling goes on.
                If Not (wrf.LogWriter Is Nothing) Then
                    wrf.WriteErrLog(wrf.LogWriter, "Failed to insert the image file """ & strImageFileName & """. " & ex.Message, _
                                    "")
                End If
                ' Writing "#Error" into the cell marks the failed image in the output.
                If Not (wdCell Is Nothing) Then
                    wdCell.Range.Text = "#Error"
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Same picture insertion as AddImageFileInCell, but into any document range. The range
        ''' text is cleared first, and there is no stretch step, so only the sizes given in the
        ''' format are applied.
        ''' </summary>
        Private Sub AddImageFileInRange(ByRef wdRange As Word.Range, ByVal strImageFileName As String, ByVal imfFormat As ImageFormatStruct)

            Dim objInLineShape As Word.InlineShape
            Dim objShape As Word.Shape

            Try
                strImageFileName = Trim(strImageFileName)

                If strImageFileName <> "" Then
                    'Add the image into document
                    If IsURL(strImageFileName) Then
                        'URLs are used as they are
                    Else
                        'Relative to absolute path only for local file
                        strImageFileName = My.Computer.FileSystem.CombinePath(TemplateFolder, strImageFileName)
                    End If

                    'Clear the range before inserting the image
                    wdRange.Text = ""
                    If imfFormat.Type = Word.WdWrapType.wdWrapInline Then
                        objInLineShape = wrf.Document.InlineShapes.AddPicture(strImageFileName, False, True, wdRange)
                        With objInLineShape
                            If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Height = imfFormat.Height
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Width = imfFormat.Width
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height >= 0 Then
                                .Width = imfFormat.Width
                                .Height = imfFormat.Height
                            End If
                        End With
                    Else
                        If imfFormat.Width < 0 Or imfFormat.Height < 0 Then
                            objShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , , , wdRange)
                        Else
                            objShape = wrf.Document.Shapes.AddPicture(strImageFileName, False, True, , , imfFormat.Width, _
                                    imfFormat.Height, wdRange)
                        End If
                        With objShape
                            If imfFormat.Height >= 0 And imfFormat.Width < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Height = imfFormat.Height
                            ElseIf imfFormat.Width >= 0 And imfFormat.Height < 0 Then
                                .LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
                                .Width = imfFormat.Width
                            End If
                            .WrapFormat.Type = imfFormat.Type
                        End With
                    End If
                End If

            Catch ex As Exception
                If Not (wrf.LogWriter Is Nothing) Then
                    wrf.WriteErrLog(wrf.LogWriter, "Failed to insert the image file """ & strImageFileName & """. " & ex.Message, _
                                    "")
                End If
                If Not (wdRange Is Nothing) Then
                    ' As in AddImageFileInCell, the failure is logged and shown as "#Error" in the
                    ' range; filling goes on.
                    wdRange.Text = "#Error"
                End If
            End Try

        End Sub

        ''' <summary>
        ''' Writes every buffered record on the buffer path. Record i goes to each field's cell
        ''' offset by i times level 0's Height rows in row fill order, or i times its Width columns
        ''' otherwise. Image fields go to AddImageFileInCell, fields without a format get the raw
        ''' value, and formatted fields get Format applied when numeric or date, plus a sign color
        ''' when numeric.
        ''' </summary>
        Private Sub FillDataByCell()

            Dim i As Integer
            Dim j As Integer

            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                ' Add data of every record
                For i = 0 To RecordCountInBuffer - 1
                    ' Show the process
                    wrf.ShowProcessRecords(i + 1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)

                    ' Add every field of the record
                    For j = 0 To Fields.Count - 1
                        ' Example: a field at row 3 with Height 2 lands in rows 3, 5 and 7 for
                        ' records 0, 1 and 2. The progress number adds the records read before
                        ' this buffer, so 25 read with 5 buffered shows records 21 to 25.
                        If IsImageField(j) Then
                            'Insert the picture
                            AddImageFileInCell(Table.Cell(Cells(j).Row + Range(0).Height * i, Cells(j).Column), DataBuffer(i, j), ImageFormat(j))
                        Else
                            'Insert other data
                            If Cells(j).Format = "" Then
                                ' Assigning Range.Text replaces the cell's content with the
                                ' buffered value.
                                Table.Cell(Cells(j).Row + Range(0).Height * i, Cells(j).Column).Range.Text = DataBuffer(i, j)
                            Else
                                With Table.Cell(Cells(j).Row + Range(0).Height * i, Cells(j).Column)
                                    If Fields(j).Type = DataTypes.NumericType Or Fields(j).Type = DataTypes.DateType Then
                                        ' Format uses the format text read from the template cell.
                                        .Range.Text = Format(DataBuffer(i, j), Cells(j).Format)
                                    Else
                                        .Range.Text = DataBuffer(i, j)
                                    End If

                                    If Fields(j).Type = DataTypes.NumericType Then
                                        ' When the three colors are equal no color is set, so the
                                        ' template's font color stays. Otherwise the buffered
                                        ' value is compared with zero: above gives PColor, below
                                        ' NColor, and exactly zero ZColor.
                                        If Not (Cells(j).PColor = Cells(j).NColor And Cells(j).PColor = Cells(j).ZColor) Then
                                            If DataBuffer(i, j) > 0 Then
                                                .Range.Font.Color = Cells(j).PColor
                                            ElseIf DataBuffer(i, j) < 0 Then
                                                .Range.Font.Color = Cells(j).NColor
                                            Else
                                                .Range.Font.Color = Cells(j).ZColor
                                            End If
                                        End If
                                    End If
                                End With
                            End If

                        End If

                    Next
                Next
            Else
                ' Column fill order: the same steps, with the record offset added to the column.
                For i = 0 To RecordCountInBuffer - 1
                    ' Show the process
                    wrf.ShowProcessRecords(i + 1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)

                    For j = 0 To Fields.Count - 1
                        If IsImageField(j) Then
                            'Insert the picture
                            AddImageFileInCell(Table.Cell(Cells(j).Row, Cells(j).Column + Range(0).Width * i), DataBuffer(i, j), ImageFormat(j))
                        Else
                            'Insert other data
                            If Cells(j).Format = "" Then
                                Table.Cell(Cells(j).Row, Cells(j).Column + Range(0).Width * i).Range.Text = DataBuffer(i, j)
                            Else
                                With Table.Cell(Cells(j).Row, Cells(j).Column + Range(0).Width * i)
                                    If Fields(j).Type = DataTypes.NumericType Or Fields(j).Type = DataTypes.DateType Then
                                        .Range.Text = Format(DataBuffer(i, j), Cells(j).Format)
                                    Else
                                        .Range.Text = DataBuffer(i, j)
                                    End If

                                    If Fields(j).Type = DataTypes.NumericType Then
                                        If Not (Cells(j).PColor = Cells(j).NColor And Cells(j).PColor = Cells(j).ZColor) Then
                                            If DataBuffer(i, j) > 0 Then
                                                .Range.Font.Color = Cells(j).PColor
                                            ElseIf DataBuffer(i, j) < 0 Then
                                                .Range.Font.Color = Cells(j).NColor
                                            Else
                                                .Range.Font.Color = Cells(j).ZColor
                                            End If
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    Next
                Next
            End If

        End Sub

        ''' <summary>
        ''' Sets the log interval once, then fills the buffer if it holds any records. A configured
        ''' interval above 1 is a record count; one above 0 and up to 1 is a fraction of RecordCount
        ''' as it stands at the first call. Example: 0.1 with 200 records gives 20, and 0.25 with 10
        ''' gives CInt(2.5) = 2, since CInt rounds halves to even.
        ''' </summary>
        Private Sub FillData()

            If RecordIntervalInLog = 0 Then
                If StartUp.recordIntervalInLog > 0 Then
                    If StartUp.recordIntervalInLog > 1 Then
                        RecordIntervalInLog = CInt(StartUp.recordIntervalInLog)
                    Else
                        RecordIntervalInLog = CInt(RecordCount * StartUp.recordIntervalInLog)
                    End If
                Else
                    RecordIntervalInLog = 0
                End If
            End If

            ' An empty buffer leaves the table untouched.
            If RecordCountInBuffer > 0 Then
                FillDataByCell()
            End If

        End Sub

        ' Fill data record by record, adding the group ranges
        Private Sub ProcessByRecord()

            Dim i As Integer
            Dim j As Int16
            Dim k As Int16

            ' Same one-time log interval setup as FillData.
            If RecordIntervalInLog = 0 Then
                If StartUp.recordIntervalInLog > 0 Then
                    If StartUp.recordIntervalInLog > 1 Then
                        RecordIntervalInLog = CInt(StartUp.recordIntervalInLog)
                    Else
                        RecordIntervalInLog = CInt(RecordCount * StartUp.recordIntervalInLog)
                    End If
                Else
                    RecordIntervalInLog = 0
                End If
            End If


            ' Per-record path: for each buffered record it first adds the range and any page
            ' break, then writes the record-level fields, then the group fields from the innermost
            ' level out to DataGroupLevel(i); levels outside that keep values written for an
            ' earlier record. A field's cell is its template cell moved by how far its level has
            ' shifted: template row 6, with the level begin at 5 originally and 11 now, gives row
            ' 12.
            If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                For i = 0 To RecordCountInBuffer - 1
                    ' Show the process
                    wrf.ShowProcessRecords(i + 1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)
                    ' Add the range
                    AddOneGroupRange(i)
                    ' Add page break for page break by group
                    AddOnePageBreak(i)

                    'Process every record
                    j = Range.Count - 1
                    ' j here is the record level, the last index of Range, and Groups is indexed
                    ' up to that level as well.
                    For k = 0 To Groups(j).Fields.Count - 1
                        If IsImageField(Groups(j).Fields(k).Index) Then
                            'Insert picture
                            AddImageFileInCell(Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column), _
                                    DataBuffer(i, Groups(j).Fields(k).Index), ImageFormat(Groups(j).Fields(k).Index))
                        Else
                            'Insert other data
                            If Cells(Groups(j).Fields(k).Index).Format = "" Then
                                ' Template row plus the level's shift from its parsed begin row.
                                Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column).Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                            Else
                                With Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column)

                                    If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Or Fields(Groups(j).Fields(k).Index).Type = DataTypes.DateType Then
                                        .Range.Text = Format(DataBuffer(i, Groups(j).Fields(k).Index), Cells(Groups(j).Fields(k).Index).Format)
                                    Else
                                        .Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                    End If

                                    If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Then
                                        If Not (Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).NColor And _
                                                Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).ZColor) Then
                                            If DataBuffer(i, Groups(j).Fields(k).Index) > 0 Then
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).PColor
                                            ElseIf DataBuffer(i, Groups(j).Fields(k).Index) < 0 Then
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).NColor
                                            Else
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).ZColor
                                            End If
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    Next k

                    'Process every record's group
                    For j = Range.Count - 2 To DataGroupLevel(i) Step -1
                        ' When DataGroupLevel(i) is the record level, the enclosing loop runs zero
                        ' times and no group field is rewritten.
                        For k = 0 To Groups(j).Fields.Count - 1
                            If IsImageField(Groups(j).Fields(k).Index) Then
                                'Insert picture
                                AddImageFileInCell(Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column), _
                                        DataBuffer(i, Groups(j).Fields(k).Index), ImageFormat(Groups(j).Fields(k).Index))
                            Else
                                'Insert other data
                                If Cells(Groups(j).Fields(k).Index).Format = "" Then
                                    Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column).Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                Else
                                    With Table.Cell(Cells(Groups(j).Fields(k).Index).Row + Range(j).BeginCell.Row - RangeBeginRow(j), Cells(Groups(j).Fields(k).Index).Column)

                                        If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Or Fields(Groups(j).Fields(k).Index).Type = DataTypes.DateType Then
                                            .Range.Text = Format(DataBuffer(i, Groups(j).Fields(k).Index), Cells(Groups(j).Fields(k).Index).Format)
                                        Else
                                            .Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                        End If

                                        If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Then
                                            If Not (Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).NColor And _
                                                    Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).ZColor) Then
                                                If DataBuffer(i, Groups(j).Fields(k).Index) > 0 Then
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).PColor
                                                ElseIf DataBuffer(i, Groups(j).Fields(k).Index) < 0 Then
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).NColor
                                                Else
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).ZColor
                                                End If
                                            End If
                                        End If
                                    End With
                                End If
                            End If
                        Next k

                    Next j


                Next i
            Else
                ' Column fill order: the same steps, shifting columns by the level's offset from
                ' RangeBeginColumn.
                For i = 0 To RecordCountInBuffer - 1
                    ' Show the process
                    wrf.ShowProcessRecords(i + 1 + RecordCount - RecordCountInBuffer, RecordCount, RecordIntervalInLog)
                    ' Add the range
                    AddOneGroupRange(i)
                    ' Add page break for page break by group
                    AddOnePageBreak(i)

                    'Process every record
                    j = Range.Count - 1
                    For k = 0 To Groups(j).Fields.Count - 1
                        If IsImageField(Groups(j).Fields(k).Index) Then
                            'Insert picture
                            AddImageFileInCell(Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j)), _
                                    DataBuffer(i, Groups(j).Fields(k).Index), ImageFormat(Groups(j).Fields(k).Index))
                        Else
                            'Insert other data
                            If Cells(Groups(j).Fields(k).Index).Format = "" Then
                                ' Example: template column 4, with the level begin at column 3
                                ' originally and 9 now, gives column 10.
                                Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j)).Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                            Else
                                With Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j))

                                    If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Or Fields(Groups(j).Fields(k).Index).Type = DataTypes.DateType Then
                                        .Range.Text = Format(DataBuffer(i, Groups(j).Fields(k).Index), Cells(Groups(j).Fields(k).Index).Format)
                                    Else
                                        .Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                    End If

                                    If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Then
                                        If Not (Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).NColor And _
                                                Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).ZColor) Then
                                            If DataBuffer(i, Groups(j).Fields(k).Index) > 0 Then
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).PColor
                                            ElseIf DataBuffer(i, Groups(j).Fields(k).Index) < 0 Then
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).NColor
                                            Else
                                                .Range.Font.Color = Cells(Groups(j).Fields(k).Index).ZColor
                                            End If
                                        End If
                                    End If
                                End With
                            End If
                        End If
                    Next k

                    'Process every record's group
                    For j = Range.Count - 2 To DataGroupLevel(i) Step -1

                        ' Same group field writes as in row order, with the column shift.
                        For k = 0 To Groups(j).Fields.Count - 1
                            If IsImageField(Groups(j).Fields(k).Index) Then
                                'Insert picture
                                AddImageFileInCell(Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j)), _
                                        DataBuffer(i, Groups(j).Fields(k).Index), ImageFormat(Groups(j).Fields(k).Index))
                            Else
                                'Insert other data
                                If Cells(Groups(j).Fields(k).Index).Format = "" Then
                                    Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j)).Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                Else
                                    With Table.Cell(Cells(Groups(j).Fields(k).Index).Row, Cells(Groups(j).Fields(k).Index).Column + Range(j).BeginCell.Column - RangeBeginColumn(j))
                                        If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Or Fields(Groups(j).Fields(k).Index).Type = DataTypes.DateType Then
                                            .Range.Text = Format(DataBuffer(i, Groups(j).Fields(k).Index), Cells(Groups(j).Fields(k).Index).Format)
                                        Else
                                            .Range.Text = DataBuffer(i, Groups(j).Fields(k).Index)
                                        End If

                                        If Fields(Groups(j).Fields(k).Index).Type = DataTypes.NumericType Then
                                            If Not (Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).NColor And _
                                                    Cells(Groups(j).Fields(k).Index).PColor = Cells(Groups(j).Fields(k).Index).ZColor) Then
                                                If DataBuffer(i, Groups(j).Fields(k).Index) > 0 Then
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).PColor
                                                ElseIf DataBuffer(i, Groups(j).Fields(k).Index) < 0 Then
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).NColor
                                                Else
                                                    .Range.Font.Color = Cells(Groups(j).Fields(k).Index).ZColor
                                                End If
                                            End If
                                        End If
                                    End With
                                End If
                            End If
                        Next k

                    Next j
                Next i
            End If

        End Sub


        ''' <summary>
        ''' Entry point. It checks the table and reader, then parses in an order the steps rely on:
        ''' ParseCellList needs the fields and the table, ParseRange needs the cells and the group
        ''' flags set by ParseGroup, ParseGroupRange needs the ranges ParseRange built, and
        ''' ParseImageList needs the cell formats. It then reads and fills buffers until
        ''' ReadFinished, removes any leftover template range, and ends with ProcessNoData.
        ''' </summary>
        Public Sub Run()

            'Running at Word only, do not run report in EXCEL file.
            If Table Is Nothing Then
                ' Checked first, since every parse and fill step addresses cells of this table.
                Throw New ApplicationException("The Word.Table object is not set.")
            ElseIf DataReader Is Nothing OrElse DataReader.IsClosed Then
                ' OrElse keeps IsClosed from being read on a Nothing reader.
                Throw New ApplicationException("The DataReader object is closed.")
            End If

            If ReportType = ReportTypes.FixTableReport Then
                ' A fixed table report uses one template slot, and ParseGroupRange rejects
                ' differing group ranges for it.
                RangeCount = 1
            End If

            ' These steps run outside the Try below, so their exceptions reach the caller without
            ' the TableReport prefix.
            ParseField()
            ParseCellList()
            ParseGroup()
            ParseRange()
            ParseGroupRange()
            ParseImageList()
            ParsePageBreak()

            Try
                Dim j As Int16
                Dim iTemplateRow As Integer  'Beginning row of the template range left over
                Dim iTemplateColumn As Integer  'Beginning column of the template range left over

                Do
                    'Read data from DataReader into DataBuffer.
                    If GroupString.Count > 0 Then
                        ' Each pass reads one buffer of records; grouped reports go through
                        ' ReadByGroup with Groups, which fills the group levels the fill steps
                        ' read.
                        ReadByGroup(DataReader, Groups)
                    Else
                        Read(DataReader)
                    End If

                    ' Fill Data in Table when there are no groups or all group ranges are the same.
                    If GroupString.Count = 0 Or IsSameInsertRange Then
                        ' Order matters: AdjustRange creates the rows, AddPageBreak needs them to
                        ' exist, FillData writes into them, and ChangeRange moves the addresses
                        ' for the next buffer.
                        AdjustRange()
                        AddPageBreak()
                        FillData()
                        ChangeRange()
                    Else
                        ' Differing group ranges need the table grown one record at a time.
                        ProcessByRecord()
                    End If

                Loop Until ReadFinished

                'Delete the template range left after the last record.
                If Not IsSameInsertRange AndAlso RecordCount > 0 Then
                    ' On the per-record path a template range is left over: in copy mode just
                    ' after level 0's final range, in insert mode at level 0's parsed begin row.
                    ' Example: level 0 ending at row 20 in copy mode removes rows from 21 on,
                    ' Height times.
                    If FillOrder = ReportBase.FillOrders.SameInGroupLevel Then
                        If IsCopyRange Then
                            iTemplateRow = Range(0).EndCell.Row + 1
                        Else
                            iTemplateRow = RangeBeginRow(0)
                        End If
                        For j = 1 To Range(0).Height
                            ' Same-index deletion removes consecutive rows.
                            Table.Cell(iTemplateRow, 1).Delete(Word.WdDeleteCells.wdDeleteCellsEntireRow)
                        Next
                    Else
                        If IsCopyRange Then
                            iTemplateColumn = Range(0).EndCell.Column + 1
                        Else
                            iTemplateColumn = RangeBeginColumn(0)
                        End If
                        For j = 1 To Range(0).Width
                            ' Column counterpart: the template columns go one after another from
                            ' iTemplateColumn.
                            Table.Cell(1, iTemplateColumn).Delete(Word.WdDeleteCells.wdDeleteCellsEntireColumn)
                        Next
                    End If
                End If

                ' Runs after the leftover template is removed, and reads RecordCount to choose
                ' between the no-data handling and the log line.
                ProcessNoData()

            Catch ex As ApplicationException
                ' ApplicationExceptions pass through as they are; any other error is wrapped with
                ' a prefix naming TableReport.
                Throw ex
            Catch ex As Exception
                Throw New Exception("Error in TableReport. " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
