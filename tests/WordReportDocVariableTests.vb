Imports Xunit

' DOCVARIABLE sets document variables from the first row, and the fields show them.
Public Class WordReportDocVariableTests
    <Fact>
    Public Sub DocVariableFieldsShowTheFirstRow()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE c (n TEXT, t REAL)")
        h.Sql("INSERT INTO c VALUES ('Ann', 12.5), ('Bob', 1)")
        Dim log As String = h.Run("@v=DOCVARIABLE(NAME=Customer,Total)" & vbLf & "SELECT n, t FROM c ORDER BY n" & vbLf &
                                  "@none=DOCVARIABLE(NAME=Customer) SELECT n FROM c WHERE 0",
                                  "<document><p><field code="" DOCVARIABLE Customer "">?</field> owes <field code="" DOCVARIABLE Total \# 0.00 "">?</field></p></document>")
        Assert.Contains("[v]    Success.", log)
        Assert.Contains(">Ann</field> owes <field code="" DOCVARIABLE Total \# 0.00 "">12.50</field>", h.Output)
        Assert.Contains("[none]    Failure.", log)
    End Sub
End Class
