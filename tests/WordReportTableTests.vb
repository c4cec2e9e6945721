Imports Xunit

' REPORT(TABLE=...) fills a table of the template through the Word stand-in.
Public Class WordReportTableTests
    Private Log As String

    ' Runs @r=<fn> over the orders (Ann Paper 25.5, Ann Pens -3.2, Bob Ink 0) on a template
    ' holding <table>, beside a picture pic.png; returns the output without line breaks.
    Private Function Report(ByVal fn As String, ByVal table As String) As String
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE o (c TEXT, p TEXT, a REAL)")
        h.Sql("INSERT INTO o VALUES ('Ann', 'Paper', 25.5), ('Ann', 'Pens', -3.2), ('Bob', 'Ink', 0)")
        System.IO.File.WriteAllText(System.IO.Path.Combine(h.Dir, "pic.png"), "")
        Log = h.Run("@r=" & fn, "<document><p>x</p>" & table & "</document>")
        Return h.Output
    End Function

    <Fact>
    Public Sub VarTableGrowsOneRowPerRecordWithFormatAndSignColours()
        Dim output As String = Report("REPORT(TABLE=T TYPE=VAR CELL=A2,B2)" & vbLf & "SELECT c, a FROM o",
            "<bookmark name=""T""><table><tr><td><p>C</p></td><td><p>A</p></td></tr>" &
            "<tr><td><p/></td><td><p>0.00;<r color=""255"">-0.00</r></p></td></tr></table></bookmark>")
        Assert.Contains("[r]    Success.", Log)
        Assert.Contains("<tr><td><p>Ann</p></td><td><p>25.50</p></td></tr><tr><td><p>Ann</p></td><td><p><r color=""255"">-3.20</r></p></td></tr>" &
                        "<tr><td><p>Bob</p></td><td><p>0.00</p></td></tr></table>", output)
    End Sub

    <Fact>
    Public Sub BookmarkInACellNamesItsTable()
        Dim output As String = Report("REPORT(TABLE=Inner CELL=A2,B2)" & vbLf & "SELECT c, p FROM o",
            "<table><tr><td><p>first</p></td></tr></table><table><tr><td><p><bookmark name=""Inner"">C</bookmark></p></td><td><p>P</p></td></tr><tr><td><p/></td><td><p/></td></tr></table>")
        Assert.Contains("[r]    Success.", Log)
        Assert.Contains("<table><tr><td><p>first</p></td></tr></table>", output)
        Assert.Contains("<tr><td><p>Ann</p></td><td><p>Paper</p></td></tr><tr><td><p>Ann</p></td><td><p>Pens</p></td></tr><tr><td><p>Bob</p></td><td><p>Ink</p></td></tr></table>", output)
    End Sub

    <Fact>
    Public Sub ColumnOrderGrowsColumnsOfTheTableGivenByIndex()
        Dim output As String = Report("REPORT(TABLE=2 FILLORDER=COL CELL=B1,B2)" & vbLf & "SELECT c, p FROM o",
            "<table><tr><td><p>first</p></td></tr></table><table><tr><td><p>C</p></td><td><p/></td></tr><tr><td><p>P</p></td><td><p/></td></tr></table>")
        Assert.Contains("<tr><td><p>C</p></td><td><p>Ann</p></td><td><p>Ann</p></td><td><p>Bob</p></td></tr>" &
                        "<tr><td><p>P</p></td><td><p>Paper</p></td><td><p>Pens</p></td><td><p>Ink</p></td></tr>", output)
    End Sub

    <Fact>
    Public Sub GroupValueOnlyWhereTheGroupStartsAndPageBreakEveryTwoRecords()
        ' Bob's group reads as null: a null after the first record starts a group of its own.
        Dim output As String = Report("REPORT(TABLE=1 CELL=A2,B2 GROUP=c GROUPRANGE=A2:B2 PAGEBREAK=2)" & vbLf & "SELECT NULLIF(c, 'Bob') AS c, p FROM o ORDER BY o.c",
            "<table><tr><td><p>C</p></td><td><p>P</p></td></tr><tr><td><p/></td><td><p/></td></tr></table>")
        Assert.Contains("<tr><td><p>Ann</p></td><td><p>Paper</p></td></tr><tr><td><p /></td><td><p>Pens</p></td></tr>" &
                        "<tr><td><p pageBreakBefore=""1"" /></td><td><p>Ink</p></td></tr>", output)
    End Sub

    <Fact>
    Public Sub GroupRangeOfItsOwnCopiesAGroupRowAboveEachGroup()
        Dim output As String = Report("REPORT(TABLE=1 CELL=A2,B3 GROUP=c GROUPRANGE=A2:B3 COPYRANGE=A3:B3)" & vbLf & "SELECT c, p FROM o ORDER BY c",
            "<table><tr><td><p>C</p></td><td><p>P</p></td></tr><tr><td><p/></td><td><p>-</p></td></tr>" &
            "<tr><td><p>-</p></td><td><p/></td></tr><tr><td><p>total</p></td><td><p/></td></tr></table>")
        Assert.Contains("<tr><td><p>Ann</p></td><td><p>-</p></td></tr><tr><td><p>-</p></td><td><p>Paper</p></td></tr><tr><td><p>-</p></td><td><p>Pens</p></td></tr>" &
                        "<tr><td><p>Bob</p></td><td><p>-</p></td></tr><tr><td><p>-</p></td><td><p>Ink</p></td></tr><tr><td><p>total</p></td>", output)
    End Sub

    <Fact>
    Public Sub ColumnOrderGroupRangeOfItsOwnCopiesAGroupColumnAndFormatsTheDetail()
        Dim output As String = Report("REPORT(TABLE=1 FILLORDER=COL CELL=B1,C2,C3 GROUP=c GROUPRANGE=B1:C3 COPYRANGE=C1:C3)" & vbLf & "SELECT c, p, a FROM o ORDER BY c",
            "<table><tr><td><p>C</p></td><td><p/></td><td><p>-</p></td><td><p>total</p></td></tr><tr><td><p>P</p></td><td><p>-</p></td><td><p/></td><td><p/></td></tr>" &
            "<tr><td><p>A</p></td><td><p>-</p></td><td><p>0.00;<r color=""255"">-0.00</r></p></td><td><p/></td></tr></table>")
        Assert.Contains("<tr><td><p>C</p></td><td><p>Ann</p></td><td><p>-</p></td><td><p>-</p></td><td><p>Bob</p></td><td><p>-</p></td><td><p>total</p></td></tr>" &
                        "<tr><td><p>P</p></td><td><p>-</p></td><td><p>Paper</p></td><td><p>Pens</p></td><td><p>-</p></td><td><p>Ink</p></td><td><p /></td></tr>" &
                        "<tr><td><p>A</p></td><td><p>-</p></td><td><p>25.50</p></td><td><p><r color=""255"">-3.20</r></p></td><td><p>-</p></td><td><p>0.00</p></td>", output)
    End Sub

    <Theory>
    <InlineData("COPYRANGE", "<td><p>Bob</p></td><td><p>t</p></td>")>
    <InlineData("RANGE", "<td><p>Bob</p></td><td><p /></td>")>
    Public Sub CopyRangeKeepsTheTemplateRowRangeInsertsEmptyRows(ByVal kind As String, ByVal lastRow As String)
        Dim output As String = Report("REPORT(TABLE=1 " & kind & "=A1:B1 CELL=A1)" & vbLf & "SELECT c FROM o",
            "<table><tr><td><p/></td><td><p>t</p></td></tr></table>")
        Assert.Contains(lastRow & "</tr></table>", output)
    End Sub

    <Fact>
    Public Sub ReservedRowsLeftOverAreDeleted()
        Dim output As String = Report("REPORT(TABLE=1 CELL=A2 RESERVE=2)" & vbLf & "SELECT p FROM o WHERE a > 0",
            "<table><tr><td><p>H</p></td></tr><tr><td><p/></td></tr><tr><td><p/></td></tr><tr><td><p>F</p></td></tr></table>")
        Assert.Contains("<table><tr><td><p>H</p></td></tr><tr><td><p>Paper</p></td></tr><tr><td><p>F</p></td></tr></table>", output)
    End Sub

    <Fact>
    Public Sub FixTableFillsTheRowsThere()
        Dim output As String = Report("REPORT(TABLE=1 TYPE=FIX CELL=A1)" & vbLf & "SELECT p FROM o WHERE a >= 0",
            "<table><tr><td><p/></td></tr><tr><td><p/></td></tr><tr><td><p>keep</p></td></tr></table>")
        Assert.Contains("<table><tr><td><p>Paper</p></td></tr><tr><td><p>Ink</p></td></tr><tr><td><p>keep</p></td></tr></table>", output)
    End Sub

    <Fact>
    Public Sub ImageFieldPutsThePictureIntoItsCell()
        Dim output As String = Report("REPORT(TABLE=1 CELL=A1,B1 IMAGE=img)" & vbLf & "SELECT c, 'pic.png' AS img FROM o LIMIT 1",
            "<table><tr><td><p/></td><td><p>INLINE W30</p></td></tr></table>")
        Assert.Matches("<td><p><picture file=""[^""]*/pic.png"" width=""30""", output)
    End Sub

    <Theory>
    <InlineData("DELRANGE", "<table><tr><td><p>H</p></td></tr></table>")>
    <InlineData("DELTABLE", "<p>x</p><p /></document>")>
    Public Sub NoDataDeletesTheRangeOrTheTable(ByVal action As String, ByVal expected As String)
        Dim output As String = Report("REPORT(TABLE=1 CELL=A2 NODATA=" & action & ")" & vbLf & "SELECT c FROM o WHERE 0",
            "<table><tr><td><p>H</p></td></tr><tr><td><p>row</p></td></tr></table>")
        Assert.Contains(expected, output)
    End Sub

    <Fact>
    Public Sub CellOutsideTheTableFails()
        Report("REPORT(TABLE=1 CELL=C9)" & vbLf & "SELECT c FROM o", "<table><tr><td><p/></td></tr></table>")
        Assert.Contains("The cell 'C9' is out of the range of table.", Log)
        Assert.Contains("[r]    Failure.", Log)
    End Sub
End Class
