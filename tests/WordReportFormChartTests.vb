Imports Xunit

' REPORT(TYPE=FORM ...) and CHART(...) run through WordReport.exe on an SQLite table.
Public Class WordReportFormChartTests
    Private Const Form As String = "<document><p>Head</p><bookmark name=""Item""><p>Item <field code="" MERGEFIELD Name "">«Name»</field> costs <field code="" QUOTE Price \# 0.00 "">Price</field></p></bookmark><p>End</p></document>"
    Private Const Chart As String = "<document><p><bookmark name=""Sales""><chart><row><c>Name</c><c>Price</c><c>Note</c></row><row><c>x</c><c>1</c><c>note</c></row><row><c>Total</c><c>99</c><c>t</c></row></chart></bookmark></p></document>"

    Private Shared Function NewHarness() As WordReportHarness
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE Items (Name TEXT, Price REAL, Region TEXT)")
        h.Sql("INSERT INTO Items VALUES ('Pen', 1.5, 'North'), ('Ink', 12, 'North'), ('Pad', 3.25, 'South'), ('Cap', 0.75, 'South')")
        Return h
    End Function

    <Fact>
    Public Sub FormRepeatsTheRangePerRecord()
        Dim h As WordReportHarness = NewHarness()
        Dim log As String = h.Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Name,Price)" & vbLf & "SELECT Name, Price FROM Items ORDER BY rowid" & vbLf, Form)
        Assert.Contains("[f]    Success.", log)
        ' The paragraphs' text, one "|" after each.
        Dim text As String = System.Text.RegularExpressions.Regex.Replace(h.Output, "</p>\s*|<[^>]*>", Function(m) If(m.Value.StartsWith("</p>"), "|", ""))
        Assert.Contains("Head|Item Pen costs 1.50|Item Ink costs 12.00|Item Pad costs 3.25|Item Cap costs 0.75|End|", text)
        Assert.DoesNotContain("«Name»", h.Output)
    End Sub

    <Fact>
    Public Sub FormValueEqualToTheNextFieldNameFillsItsOwnField()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE t (Name TEXT, Cat TEXT)")
        h.Sql("INSERT INTO t VALUES ('Pen', 'Office'), ('cat', 'Office'), ('Pad', 'Paper')")
        h.Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Name,Cat)" & vbLf & "SELECT Name, Cat FROM t ORDER BY rowid" & vbLf,
              "<document><bookmark name=""Item""><p><field code="" MERGEFIELD Name "">«Name»</field> in <field code="" MERGEFIELD Cat "">«Cat»</field></p></bookmark></document>")
        Dim text As String = System.Text.RegularExpressions.Regex.Replace(h.Output, "</p>\s*|<[^>]*>", Function(m) If(m.Value.StartsWith("</p>"), "|", ""))
        Assert.Contains("Pen in Office|cat in Office|Pad in Paper|", text)
        Assert.DoesNotContain("MERGEFIELD", h.Output)
    End Sub

    <Fact>
    Public Sub FormGroupWithOneRecordFillsTheTemplateInPlace()
        Dim h As WordReportHarness = NewHarness()
        Dim log As String = h.Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Region,Name GROUP=Region GROUPRANGE=Reg)" & vbLf & "SELECT Region, Name FROM Items WHERE Name = 'Pad'" & vbLf,
            "<document><p>A heading longer than the region line</p><bookmark name=""Reg""><p>Region <field code="" MERGEFIELD Region "">«Region»</field></p>" &
            "<bookmark name=""Item""><p>Item <field code="" MERGEFIELD Name "">«Name»</field></p></bookmark></bookmark><p>End</p></document>")
        Assert.Contains("[f]    Success.", log)
        Assert.Contains("Region South|Item Pad|End|", System.Text.RegularExpressions.Regex.Replace(h.Output, "</p>\s*|<[^>]*>", Function(m) If(m.Value.StartsWith("</p>"), "|", "")))
    End Sub

    <Fact>
    Public Sub FormNoDataDelRangeRemovesTheRangeAndOtherwiseBlanksIt()
        Dim h As WordReportHarness = NewHarness()
        Dim log As String = h.Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Name,Price NODATA=DELRANGE)" & vbLf & "SELECT Name, Price FROM Items WHERE 0" & vbLf, Form)
        Assert.Contains("[f]    Success.", log)
        Assert.DoesNotContain("costs", h.Output)
        h.Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Name,Price)" & vbLf & "SELECT Name, Price FROM Items WHERE 0" & vbLf, Form)
        Assert.Contains("Item  costs </p>", h.Output.Replace("<bookmarkStart name=""Item"" />", ""))
    End Sub

    <Fact>
    Public Sub FormCellWithNoFieldFails()
        Dim log As String = NewHarness().Run("@f = REPORT(TYPE=FORM RANGE=Item CELL=Name,Cost)" & vbLf & "SELECT Name, Price FROM Items" & vbLf, Form)
        Assert.Contains("Can not find the field ""Cost""", log)
        Assert.Contains("[f]    Failure.", log)
    End Sub

    <Fact>
    Public Sub ChartGetsOneWholeTemplateRowPerRecordUnderTheHeader()
        Dim h As WordReportHarness = NewHarness()
        Dim log As String = h.Run("@c = CHART(CHART=Sales TYPE=VAR CELL=A2,B2)" & vbLf & "SELECT Name, Price FROM Items ORDER BY rowid" & vbLf, Chart)
        Assert.Contains("[c]    Success.", log)
        Assert.Contains("<row><c>Name</c><c>Price</c><c>Note</c></row><row><c>Pen</c><c>1.5</c><c>note</c></row><row><c>Ink</c><c>12</c><c>note</c></row>" &
                        "<row><c>Pad</c><c>3.25</c><c>note</c></row><row><c>Cap</c><c>0.75</c><c>note</c></row><row><c>Total</c><c>99</c><c>t</c></row></chart>", h.Output)
    End Sub

    <Fact>
    Public Sub FixChartWithCopyRangeCopiesTheTemplateRangeIntoTheRowsThere()
        Dim h As WordReportHarness = NewHarness()
        h.Run("@c = CHART(CHART=Sales TYPE=FIX COPYRANGE=A2:C2 CELL=A2,B2)" & vbLf & "SELECT Name, Price FROM Items WHERE Price > 1 ORDER BY rowid" & vbLf,
              Chart.Replace("<row><c>Total</c>", "<row /><row /><row><c>Total</c>"))
        Assert.Contains("<row><c>Pen</c><c>1.5</c><c>note</c></row><row><c>Ink</c><c>12</c><c>note</c></row><row><c>Pad</c><c>3.25</c><c>note</c></row>" &
                        "<row><c>Total</c><c>99</c><c>t</c></row></chart>", h.Output)
    End Sub

    <Fact>
    Public Sub ChartGroupRangeGetsACopyAboveEachGroup()
        Dim h As WordReportHarness = NewHarness()
        h.Run("@c = CHART(CHART=Sales TYPE=VAR CELL=A2,A3,B3 GROUP=Region GROUPRANGE=A2:B3)" & vbLf & "SELECT Region, Name, Price FROM Items ORDER BY Region, rowid" & vbLf,
              "<document><p><bookmark name=""Sales""><chart><row><c>Name</c><c>Price</c></row><row><c /><c>g</c></row><row><c>d</c><c>1</c></row><row><c>Total</c><c>99</c></row></chart></bookmark></p></document>")
        Assert.Contains("<row><c>Name</c><c>Price</c></row><row><c>North</c><c>g</c></row><row><c>Pen</c><c>1.5</c></row><row><c>Ink</c><c>12</c></row>" &
                        "<row><c>South</c><c>g</c></row><row><c>Pad</c><c>3.25</c></row><row><c>Cap</c><c>0.75</c></row><row><c>Total</c><c>99</c></row></chart>", h.Output)
    End Sub

    <Fact>
    Public Sub ChartNoDataDelRangeClearsTheRange()
        Dim h As WordReportHarness = NewHarness()
        h.Run("@c = CHART(CHART=1 CELL=A2,B2 NODATA=DELRANGE)" & vbLf & "SELECT Name, Price FROM Items WHERE 0" & vbLf, Chart)
        Assert.Contains("<row><c>Name</c><c>Price</c><c>Note</c></row><row><c /><c /><c /></row><row><c>Total</c><c>99</c><c>t</c></row></chart>", h.Output)
    End Sub

    <Fact>
    Public Sub MissingChartFails()
        Dim log As String = NewHarness().Run("@c = CHART(CHART=Nope CELL=A2,B2)" & vbLf & "SELECT Name, Price FROM Items" & vbLf, Chart)
        Assert.Contains("The chart ""Nope"" does not exist.", log)
        Assert.Contains("[c]    Failure.", log)
    End Sub
End Class
