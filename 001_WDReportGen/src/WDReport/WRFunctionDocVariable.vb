Imports Word = Microsoft.Office.Interop.Word

Namespace WDReport
Partial Public Class WRFunction

    ''' <summary>
    ''' Sets one document variable for each name in NAME from the columns of the query's first
    ''' row, in order, and updates the document's fields so that DOCVARIABLE fields show them. No
    ''' row, or any error, is logged and gives False.
    ''' </summary>
    Private Function ExecuteDocVariable() As Boolean
        ' False stays the result on every way out except the final Return True: the two
        ' data-source errors, Exit Function when the query gives no row, and the Catch.
        ExecuteDocVariable = False

        Try
            ' A negative index means the name is not among the configured data sources. Otherwise
            ' the index points into wrf.Connection and wrf.DSConnected, which OpenDataSources
            ' sizes together, so a source whose connection failed is caught by the next test.
            Dim intConnIndex As Short = GetDataSourceIndex(DataSource)
            If intConnIndex < 0 Then
                wrf.WriteErrLog(wrf.LogWriter, _
                        "Connection error in [" & FunctionLabel & _
                        "]. Can not find data source """ & DataSource & """.", "")
            ElseIf Not wrf.DSConnected(intConnIndex) Then
                wrf.WriteErrLog(wrf.LogWriter, _
                        "Connection error in [" & FunctionLabel & _
                        "]. Can not connect to the data source """ & DataSource & """.", "")
            Else
                Dim astrNames(MaxItemsOfListCount - 1) As String
                Dim intNameCount As Integer
                Dim wdDocument As Word.Document = wrf.Document

                SplitList(NameListString, intNameCount, astrNames)
                wrf.WriteLog(wrf.LogWriter, SQL, False)
                Using cmd As Common.DbCommand = wrf.Connection(intConnIndex).CreateCommand
                    cmd.CommandText = SQL
                    ' A timeout of 0 lets the query run without a time limit.
                    cmd.CommandTimeout = 0
                    Using dr As Common.DbDataReader = cmd.ExecuteReader
                        If Not dr.Read Then
                            wrf.WriteErrLog(wrf.LogWriter, "The query of [" & FunctionLabel & "] returns no record.", "")
                            Exit Function
                        End If
                        ' Names pair with columns by position, so name i takes column i. Extra
                        ' columns are ignored. More names than columns make GetValue throw, and
                        ' the Catch logs it and returns False, with the earlier variables already
                        ' set.
                        For i As Integer = 0 To intNameCount - 1
                            Dim strValue As String = dr.GetValue(i).ToString() ' Null gives ""
                            Try
                                ' Reading a variable that does not exist throws, so the Catch
                                ' falls back to Add, which creates it with the value.
                                wdDocument.Variables(astrNames(i)).Value = strValue
                            Catch ex As Exception
                                wdDocument.Variables.Add(astrNames(i), strValue)
                            End Try
                        Next
                    End Using
                End Using
                ' This runs once, after every variable is set, so that each DOCVARIABLE field
                ' reads the new values.
                wdDocument.Fields.Update()
                Return True
            End If
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to execute DOCVARIABLE function.", ex.Message)
        End Try
    End Function

End Class
End Namespace
