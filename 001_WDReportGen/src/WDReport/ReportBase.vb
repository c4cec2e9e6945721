Option Explicit On

Imports Microsoft.Office.Interop

Namespace WDReport
Public MustInherit Class ReportBase

    Private Const BufferMaxRow As Integer = 10000
    ''' <summary>
    ''' Shared by every instance, and Read and ReadByGroup re-dimension it on each call, which
    ''' discards the previous buffer.
    ''' </summary>
    Protected Shared DataBuffer(,) As Object
    Protected ReadFinished As Boolean = False 'ture = all data read; false = buffer is full and not all data read yet
    Protected RecordCount As Integer 'total # of records read so far
    Protected RecordCountInBuffer As Integer '# of records actually read in buffer
    Protected DataGroupLevel() As Short ' Group levels of data in buffer; 0 for non-grouped data

    Private FieldValueForGroup() As Object ' Values of fields for grouping
    Protected Fields() As FieldStruct 'Fields to be included (at least in filled reports)
    Protected Groups() As GroupStruct 'Data groups 
    Protected Const MaxItemsOfListCount As Short = 1024 'Max length of image list and group list


    Friend ReportType As Short = 0 ' New = 0(deault), or Existing = 1
    Friend FillOrder As Short = 0 ' Horizontal = 0(deault), or Vertical = 1
    Friend CellListString As String = "" ' Cell list name defined in the template
    Friend RangeString As String = "" ' Range name defined in the template
    Friend IsCopyRange As Boolean = False ' True = copy the range; False = don't copy the range
    Friend ImageListString As String = "" ' Image list
    Friend PageBreakString As String ' Condition for page breaks
    Friend RangeCount As Short = 1 ' Copy the range how many times
    Friend NoDataAction As NoDataActions  ' 0=do nothing, 1=delete range, 2=delete table
    Friend GroupString() As String ' Names of fields for grouping
    Friend GroupRangeString() As String ' Group information as defined in WDR file
    Protected IsImageField() As Boolean ' Fields included in image list?
    Protected ImageFormat() As ImageFormatStruct ' Image format information as defined in WDR file

    Protected TemplateFolder As String

    Protected PageBreakByRecord As Integer '>0 if page break by record was defined
    Protected PageBreakByGroup As Integer '>0 if page break by group was defined
    Protected PageBreakGroupLevel As Integer '>0 if page break by group was defined

    Protected CellIdInGroup(,) As Short ' = k if this cell was in group k, = -1 if this cell was not in any group
    Protected GroupFieldCount() As Short ' # of fields before this group
    Protected IsGroupField() As Boolean ' Fields defined as grouping?
    Protected GroupCounterForPageBreak As Integer '>0 if page break by group was defined
    Protected RecordCounterForPageBreak As Integer '>0 if page break by record was defined


    Friend DataReader As Common.DbDataReader ' Database reader to get data

    Protected FieldCount As Short ' # of fields
    Protected RecordIntervalInLog As Integer ' track records at this interval in the log

    Public MustOverride Sub ParseCellList() ' Parse cell list required to define cell position in filled reports
    Public MustOverride Sub ParseRange() ' Parse range
    Public MustOverride Sub ParseGroupRange() ' Paser extradta for grouped table

    ''' <summary>
    ''' Returns the zero-based index of the first column whose name matches, or -1 when none matches
    ''' or the reader throws. intCompare 0 compares by binary value and is case-sensitive, 1
    ''' compares as text.
    ''' </summary>
    Private Function IndexInFields(ByRef dataReader As Common.DbDataReader, ByVal strTarget As String, Optional ByVal intCompare As Short = 0) As Short

        Dim i As Short
        Dim iTarget As Short = -1

        Try

            For i = 0 To dataReader.FieldCount - 1

                'If No Case == True, it is not case sensitive
                If StrComp(dataReader.GetName(i), strTarget, intCompare) = 0 Then
                    iTarget = i
                    Exit For
                End If

            Next

        Catch ex As Exception

        End Try

        Return iTarget

    End Function
    Private Function GetGroupLevel(ByRef dataReader As Common.DbDataReader, ByVal i As Integer, ByRef dataGroups() As GroupStruct) As Short

        '    Return record group info by comparing with the info of the previous record
        Dim intGrpLevel As Short
        Dim fc As Short
        Dim iGrp As Integer

        ' Only the first record of the whole read gets level 0. RecordCountInBuffer still holds
        ' the previous buffer's count on later calls, so row 0 of a new buffer is compared with
        ' the last record read before it.
        If i = 0 And RecordCountInBuffer = 0 Then
            intGrpLevel = 0
        Else
            ' Defaults to the last entry of Groups, which holds the non-grouping fields, so a
            ' record with no group change is a plain record. The first group with any differing
            ' field gives the level, e.g. a change only in group 1 of two groups gives 1.
            intGrpLevel = dataGroups.Count - 1
            For iGrp = 0 To dataGroups.Count - 2
                For fc = 0 To dataGroups(iGrp).Fields.Count - 1
                    If Not Equals(IIf(dataReader.IsDBNull(dataGroups(iGrp).Fields(fc).Index), "", dataReader.GetValue(dataGroups(iGrp).Fields(fc).Index)), FieldValueForGroup(dataGroups(iGrp).Fields(fc).Index)) Then
                        intGrpLevel = iGrp
                        GoTo ExitOfGetGroupLevel
                    End If
                Next fc
            Next iGrp
        End If

ExitOfGetGroupLevel:

        Return intGrpLevel

    End Function

    Friend Sub Read(ByRef dataReader As Common.DbDataReader)

        Dim iRow, iFld As Integer

        ReDim DataBuffer(BufferMaxRow - 1, dataReader.FieldCount - 1)
        ReDim DataGroupLevel(BufferMaxRow - 1)

        iRow = 0
        Do
            If RecordCount = 0 And iRow = 0 Then ' Get the first row
                If Not dataReader.Read() Then ' No data returned
                    ReadFinished = True
                    Exit Do
                End If
            End If

            DataGroupLevel(iRow) = 0 ' No group level

            ' Populate the row
            For iFld = 0 To dataReader.FieldCount - 1
                If dataReader.IsDBNull(iFld) Then
                    ' Nulls are buffered as empty strings, not DBNull.
                    DataBuffer(iRow, iFld) = ""
                Else
                    DataBuffer(iRow, iFld) = (dataReader.GetValue(iFld))
                End If
            Next iFld

            iRow += 1

            ' Get next row
            If Not dataReader.Read() Then
                ReadFinished = True
                Exit Do
            End If

            If iRow >= BufferMaxRow Then
                ReadFinished = False
                Exit Do
            End If
        Loop

        RecordCountInBuffer = iRow
        RecordCount += RecordCountInBuffer

        StartUp.wrf.WriteLog(StartUp.wrf.LogWriter, "[" & StartUp.wdrFunction.FunctionLabel & "]" &
                             "    Returns " & RecordCountInBuffer & IIf(RecordCountInBuffer > 1, " records", " record") & " from the data source.", True)
    End Sub
    Friend Sub ReadByGroup(ByRef dataReader As Common.DbDataReader, ByRef dataGroups() As GroupStruct)

        Dim iRow As Integer
        Dim iFld, iFLevel, iGLevel, iGMaxLevel As Short

        ReDim DataBuffer(BufferMaxRow - 1, dataReader.FieldCount - 1)
        ReDim DataGroupLevel(BufferMaxRow - 1)

        iRow = 0
        Do
            ' Only the very first call fetches the first row itself. Later calls start on the row
            ' that the previous call already read but could not store because the buffer was full,
            ' so nothing else may advance DataReader between calls.
            If RecordCount = 0 And iRow = 0 Then ' Get the first row
                If Not dataReader.Read() Then ' No data returned
                    ReadFinished = True
                    Exit Do
                End If
            End If

            ' The level must be computed before FieldValueForGroup is overwritten below, because
            ' GetGroupLevel compares the current row with the values kept from the previous
            ' record, including the last record of the previous buffer.
            DataGroupLevel(iRow) = GetGroupLevel(dataReader, iRow, dataGroups)

            ' Prepopulate FieldValueForGroup()
            For iFld = 0 To dataReader.FieldCount - 1
                If dataReader.IsDBNull(iFld) Then
                    FieldValueForGroup(iFld) = ""
                Else
                    FieldValueForGroup(iFld) = (dataReader.GetValue(iFld))
                End If
            Next iFld

            ' Populate fields for each group level 
            ' First from the bottom most level to the group level 
            ' Then for the record level (but not for the group levels below
            iGMaxLevel = dataGroups.Count - 1
            ' Fields of groups above the row's level are left unassigned, so a group's values
            ' appear only on the row where that group starts. With two groups, a row at level 1
            ' gets the fields of entries 2 and 1 but not those of group 0. Non-grouping fields are
            ' always written because the loop starts at the last entry.
            For iGLevel = iGMaxLevel To DataGroupLevel(iRow) Step -1
                ' Replace DataBuffer() with the value in FieldValueForGroup() for group fields
                For iFLevel = 0 To dataGroups(iGLevel).Fields.Count - 1
                    DataBuffer(iRow, dataGroups(iGLevel).Fields(iFLevel).Index) = _
                        FieldValueForGroup(dataGroups(iGLevel).Fields(iFLevel).Index)
                Next iFLevel
            Next iGLevel

            iRow += 1

            ' Get next row
            If Not dataReader.Read() Then
                ReadFinished = True
                Exit Do
            End If

            If iRow >= BufferMaxRow Then
                ReadFinished = False
                Exit Do
            End If
        Loop

        RecordCountInBuffer = iRow
        RecordCount += RecordCountInBuffer

        StartUp.wrf.WriteLog(StartUp.wrf.LogWriter, "[" & StartUp.wdrFunction.FunctionLabel & "]" &
                             "    Returns " & RecordCountInBuffer & IIf(RecordCountInBuffer > 1, " records", " record") & " from the data source.", True)
    End Sub

    Protected Friend Sub New()
        Initialize()
    End Sub

    Protected Sub Initialize()

        DataReader = Nothing

        ReportType = 0 ' New = 0(deault), or Existing = 1
        FillOrder = 0 ' Horizontal = 0(deault), or Vertical = 1
        CellListString = "" ' Cell list in the template
        RangeString = "" ' Range name defined in the template
        ImageListString = ""
        ReDim IsImageField(-1)
        ReDim ImageFormat(-1)
        RangeCount = 1 ' Copy the range how many times
        NoDataAction = NoDataActions.DoNothing
        IsCopyRange = False ' True = copy the range; False = don't copy the range
        PageBreakString = ""
        RecordIntervalInLog = 0 ' don't track records in log by default
        ReDim GroupString(-1)
        ReDim GroupRangeString(-1)
        GroupCounterForPageBreak = 0
        RecordCounterForPageBreak = 0

        ' RecordCount 0 is what makes the next read fetch the first row itself. Fields and Groups
        ' are not reset here.
        RecordCount = 0
        RecordCountInBuffer = 0
        ReadFinished = False
    End Sub

    Private Function GetDataType(ByRef objType As Type) As DataTypes
        Dim DataType As DataTypes = DataTypes.OtherType

        ' Types not listed here, such as Boolean, Guid or byte arrays, fall to OtherType.
        Select Case Type.GetTypeCode(objType)
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                DataType = DataTypes.NumericType

            Case TypeCode.Char, TypeCode.String
                DataType = DataTypes.StringType

            Case TypeCode.DateTime
                DataType = DataTypes.DateType

        End Select

        Return DataType

    End Function
    Protected Sub ParseField()
        Dim iFld As Integer

        ' Uses the DataReader field, not a parameter, so it must be assigned before this runs.
        ' Every field starts as non-grouping.
        ReDim Fields(DataReader.FieldCount - 1)
        ReDim IsGroupField(Fields.Count - 1)

        For iFld = 0 To DataReader.FieldCount - 1
            Fields(iFld).Name = DataReader.GetName(iFld)
            Fields(iFld).Type = GetDataType(DataReader.GetFieldType(iFld))
            IsGroupField(iFld) = False
        Next


    End Sub
    Protected Sub ParseGroup()
        Dim isNumGiven As Boolean
        Dim intNonGrpFieldCount As Short
        Dim intGroupCount As Short
        Dim intGrpFieldCount As Integer
        Dim exc As ApplicationException
        Dim ex As Exception
        Try
            Dim astrGroupFields(MaxItemsOfListCount - 1) As String

            'Check against jump group number.
            Dim iGrp As Integer

            For iGrp = 0 To GroupString.Count - 1
                If GroupString(iGrp).Trim() = "" Then Exit For
            Next iGrp

            If iGrp < GroupString.Count Then
                ReDim Preserve GroupString(iGrp - 1)
            End If


            ' Holds one entry more than the group list; the last entry receives every field not
            ' named in any group.
            ReDim Groups(GroupString.Count)
            ' Sized to all fields and indexed by field position, so ReadByGroup must not run
            ' before this.
            ReDim FieldValueForGroup(Fields.Count - 1)

            intNonGrpFieldCount = Me.Fields.Count

            ' Loop each group
            For iGrp = 0 To GroupString.Count - 1
                ' Parse the group string
                Call StringPro.SplitList(GroupString(iGrp), intGroupCount, astrGroupFields)

                If intGroupCount <= 0 Then Exit For

                ReDim Groups(iGrp).Fields(intGroupCount - 1)

                isNumGiven = False
                ' Only the first item decides the format. If it is numeric, every item is taken as
                ' a 1-based field position, and a later non-numeric item fails the conversion and
                ' is reported through the generic catch below.
                If IsNumeric(astrGroupFields(0)) Then
                    isNumGiven = True
                End If

                ' Populate fields for teh current group
                For intGrpFieldCount = 0 To intGroupCount - 1

                    If isNumGiven Then
                        Groups(iGrp).Fields(intGrpFieldCount).Index = CType(astrGroupFields(intGrpFieldCount), Short) - 1
                    Else
                        ' Compare mode 1 makes the name lookup case-insensitive.
                        Groups(iGrp).Fields(intGrpFieldCount).Index = IndexInFields(DataReader, astrGroupFields(intGrpFieldCount), 1)
                    End If

                    
                        If Groups(iGrp).Fields(intGrpFieldCount).Index < 0 Or
                        Groups(iGrp).Fields(intGrpFieldCount).Index >= Fields.Count Then
                            Throw New ApplicationException("Syntax error. Failed to parse group " & (iGrp + 1) & ". Can not find field """ &
                                                           astrGroupFields(intGrpFieldCount) & """.")
                        End If

                        Groups(iGrp).Fields(intGrpFieldCount).Name = DataReader.GetName(Groups(iGrp).Fields(intGrpFieldCount).Index)

                        IsGroupField(Groups(iGrp).Fields(intGrpFieldCount).Index) = True
                Next intGrpFieldCount

                ' Counts the fields left for the last, non-grouping entry.
                intNonGrpFieldCount = intNonGrpFieldCount - Groups(iGrp).Fields.Count
            Next iGrp

            ' Find non-grouping field
            ReDim Groups(GroupString.Count).Fields(intNonGrpFieldCount - 1)
            Dim iFld As Integer
            intGrpFieldCount = 0
            For iFld = 0 To Fields.Count - 1
                If Not IsGroupField(iFld) Then
                    Groups(GroupString.Count).Fields(intGrpFieldCount).Name = DataReader.GetName(iFld)
                    Groups(GroupString.Count).Fields(intGrpFieldCount).Index = iFld
                    intGrpFieldCount += 1
                End If
            Next iFld

        Catch exc
            ' Messages already built here are rethrown unchanged; any other error gets the "Syntax
            ' error" prefix below.
            Throw exc

        Catch ex
            Throw New Exception("Syntax error. Failed to parse group. " & ex.Message)

        End Try

    End Sub
    Protected Sub ParseImageFormat(ByRef strImageFormat As String, ByRef intFormatFlag As Short, ByRef ifImageField As ImageFormatStruct)

        Dim i As Integer
        Dim strFormat, strNum As String
        Dim ex As Exception

        Try
            ' Initialize
            If intFormatFlag = 0 Then
                ifImageField.Type = Word.WdWrapType.wdWrapInline
            Else
                ifImageField.Type = Word.WdWrapType.wdWrapNone
            End If
            ifImageField.Stretch = False
            ' -1 marks a size that was not given. "W120" sets the width to 120, and a non-numeric
            ' tail such as "WX" is ignored, as are unknown words.
            ifImageField.Width = -1
            ifImageField.Height = -1

            i = 1
            ' The loop ends only because the call below moves i past each word it returns. Later
            ' words override earlier ones, so "SQUARE TIGHT" gives tight wrapping.
            Do While i <= Len(strImageFormat)

                strFormat = UCase(StringPro.strGetWordBySymbol(strImageFormat, i, False))

                Select Case strFormat
                    ' Wdwraptype
                    Case "INLINE"
                        ifImageField.Type = Word.WdWrapType.wdWrapInline
                    Case "NONE"
                        ifImageField.Type = Word.WdWrapType.wdWrapNone
                    Case "SQUARE"
                        ifImageField.Type = Word.WdWrapType.wdWrapSquare
                    Case "THROUGH"
                        ifImageField.Type = Word.WdWrapType.wdWrapThrough
                    Case "TIGHT"
                        ifImageField.Type = Word.WdWrapType.wdWrapTight
                    Case "TOPBOTTOM"
                        ifImageField.Type = Word.WdWrapType.wdWrapTopBottom
                    Case "STRETCH"
                        ifImageField.Stretch = True

                    Case Else
                        If Left(strFormat, 1) = "W" Then
                            strNum = Mid(strFormat, 2)
                            If IsNumeric(strNum) Then
                                ifImageField.Width = CType(strNum, Single)
                            End If
                        ElseIf Left(strFormat, 1) = "H" Then
                            strNum = Mid(strFormat, 2)
                            If IsNumeric(strNum) Then
                                ifImageField.Height = CType(strNum, Single)
                            End If
                        End If
                End Select
            Loop

        Catch ex
        End Try

    End Sub
    Protected Sub ParseImageList()

        ' Sized from Fields, so ParseField must run first. An empty image list leaves every flag
        ' False and returns before TemplateFolder is set.
        ReDim IsImageField(Fields.Count - 1)
        ReDim ImageFormat(Fields.Count - 1)

        Dim isNumGiven As Boolean
        Dim intImageFieldIndex As Integer
        Dim intImageCount As Integer

        Dim astrImageFields(MaxItemsOfListCount - 1) As String
        Dim i As Integer
        Dim exc As ApplicationException
        Dim ex As Exception

        Try
            ' Parse out the image list
            StringPro.SplitList(ImageListString, intImageCount, astrImageFields)

            If intImageCount <= 0 Then Exit Sub

            isNumGiven = False
            If IsNumeric(astrImageFields(0)) Then
                isNumGiven = True
            End If

            ' Loop each field name in the image list
            For i = 0 To intImageCount - 1
                If isNumGiven Then
                    intImageFieldIndex = CType(astrImageFields(i), Short) - 1
                Else
                    intImageFieldIndex = IndexInFields(DataReader, astrImageFields(i), 1)
                End If

                    If intImageFieldIndex < 0 Or intImageFieldIndex >= Fields.Count Then
                    Throw New ApplicationException("Syntax error. Failed to parse image. Can not find field """ & astrImageFields(i) & """ in the image list.")
                End If

                IsImageField(intImageFieldIndex) = True
            Next i

            ' Set only when at least one image field is given; it is the folder of the template
            ' actually in use.
            TemplateFolder = My.Computer.FileSystem.GetParentPath(StartUp.wrf.ActualTemplateName)

        Catch exc
            Throw exc

        Catch ex
            Throw New Exception("Syntax error. Failed to parse image. " & ex.Message)
        End Try

    End Sub
    Protected Function ParsePageBreak() As Boolean

        Dim intPos As Integer
        Dim strPageBreakList As String
        Dim intGPos As Integer
        Dim strValue As String = ""
        Dim strWord As String

        ParsePageBreak = False
        PageBreakByRecord = 0
        PageBreakByGroup = 0
        PageBreakGroupLevel = 0

        If PageBreakString <> "" Then
            intPos = 1
            Do While intPos <= Len(PageBreakString)
                strWord = StringPro.strGetWordBySymbol(PageBreakString, intPos, True)

                If strWord = "," And strValue = "," Then
                    strPageBreakList = ""
                    ' so I don't check it again
                Else
                    ' Remove wrapping quotations (e.g. "xyz") or square brackets (e.g. [xyz])
                    strValue = StringPro.strTrimQuotation(strWord)

                    If strValue <> "," Then
                        strPageBreakList = UCase(strValue) ' Standardized page break list

                        ' Page break by group
                        intGPos = InStr(strPageBreakList, "G") ' look for "G" in strPageBreakList
                        ' An item is read as a group break only while no group break has been
                        ' accepted; otherwise it falls to the record branch. For example, "3G2"
                        ' means a break after every 3 groups at level 2, and "3G" uses level 1.
                        If intGPos > 0 And PageBreakByGroup <= 0 Then
                            strWord = Mid(strPageBreakList, intGPos + 1) ' get the string after "G"
                            If strWord = "" Then ' only "G", no group level given. use top group level
                                PageBreakGroupLevel = 1
                            ElseIf IsNumeric(strWord) Then
                                PageBreakGroupLevel = CType(strWord, Short) ' get group level defined after "G"
                            End If
                            strWord = Left(strPageBreakList, intGPos - 1) ' get the string before "G"
                            If IsNumeric(strWord) Then
                                PageBreakByGroup = CType(strWord, Short) ' number defined before "G"
                            End If
                            ' The level is 1-based and must not exceed the number of group
                            ' strings. A bare "G" has no count before it and is rejected.
                            If PageBreakByGroup > 0 And PageBreakGroupLevel > 0 And PageBreakGroupLevel <= GroupString.Count Then
                                ParsePageBreak = True
                            Else
                                PageBreakByGroup = 0
                                PageBreakGroupLevel = 0
                            End If

                            ' Page break by record
                        ElseIf PageBreakByRecord <= 0 Then
                            ' "5R" and "5" both mean a break after every 5 records. Numbers above
                            ' 32767 make the conversion throw, and that is not caught here.
                            If Right(strPageBreakList, 1) = "R" Then ' look for "R' at the end
                                strWord = Left(strPageBreakList, Len(strPageBreakList) - 1) ' get the string before "R"
                            Else
                                strWord = strPageBreakList ' no "R" at the end. get the whole string
                            End If

                            If IsNumeric(strWord) Then
                                PageBreakByRecord = CType(strWord, Short) ' number defined before "R"
                            End If
                            If PageBreakByRecord > 0 Then
                                ParsePageBreak = True
                            Else
                                PageBreakByRecord = 0
                            End If

                        End If
                    End If
                End If
            Loop

        Else ' No page break defined, not an error
            ParsePageBreak = True

        End If

        ' Succeeds when at least one item was valid or the string is empty. When the same kind of
        ' break is given twice, the first valid one wins.
        If Not ParsePageBreak Then Throw New ApplicationException("Syntax error. Error in pagebreak """ & PageBreakString & """.")

    End Function

    Protected Enum DataTypes
        OtherType = 0
        NumericType
        StringType
        DateType
    End Enum

    Protected Structure FieldStruct
        Dim Name As String
        Dim Type As DataTypes
    End Structure
    Public Structure ImageFormatStruct
        Dim Type As Integer
        Dim Stretch As Boolean
        Dim Width As Single
        Dim Height As Single
    End Structure

    ' Report.ReportType and FillDirection set what these names read.
    Friend Enum ReportTypes
        GridReport = Report.ReportType.VarTable
        FixTableReport = Report.ReportType.FixTable
    End Enum

    Friend Enum FillOrders
        SameInGroupLevel = FillDirection.ByRow
    End Enum

    Friend Enum NoDataActions
        DoNothing
        DeleteRange
        DeleteTable
    End Enum

End Class
End Namespace
