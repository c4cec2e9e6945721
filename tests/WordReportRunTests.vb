Imports System.IO
Imports Xunit

' WordReport.exe runs a script of EXECSQL functions on the example DSN.
Public Class WordReportRunTests
    Private Const Blank As String = "<document><p>x</p></document>"

    <Fact>
    Public Sub ExecSqlChangesDatabaseWithParameter()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE t (v INTEGER)")
        Dim log As String = h.Run("@a=EXECSQL()" & vbLf & "INSERT INTO t VALUES (1)" & vbLf &
                                  "@b = EXECSQL(CONNECT=1)" & vbLf & "UPDATE t SET v = v + {V}", Blank, "V=41")
        Assert.Contains("[a]    Success.", log)
        Assert.Contains("[b]    Success.", log)
        Assert.Equal("42", h.Sql("SELECT v FROM t"))
        Assert.True(File.Exists(h.OutputFile))
    End Sub

    <Fact>
    Public Sub ParseAndConnectErrorsAreLoggedAndTheRunGoesOn()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE t (v INTEGER)")
        Dim log As String = h.Run("@bad=EXECSQL(FOO=1)" & vbLf & "INSERT INTO t VALUES (1)" & vbLf &
                                  "@c=EXECSQL(CONNECT=nosuch) INSERT INTO t VALUES (2)" & vbLf &
                                  "@d=EXECSQL() /* comment */ INSERT INTO t VALUES (3)", Blank)
        Assert.Contains("Parse error in [bad]. Syntax error. Unknown parameter name ""FOO"".", log)
        Assert.Contains("[c]    EXECSQL(CONNECT=nosuch)" & Environment.NewLine, log)
        Assert.Contains("Can not find data source ""nosuch"".", log)
        Assert.Contains("[c]    Failure.", log)
        Assert.Contains("[d]    Success.", log)
        Assert.Equal("3", h.Sql("SELECT group_concat(v) FROM t"))
    End Sub

    <Fact>
    Public Sub EleventhFunctionIsOnlyLogged()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE t (v INTEGER)")
        Dim script As String = ""
        For i As Integer = 1 To 11
            script &= "@f" & i & "=EXECSQL() INSERT INTO t VALUES (" & i & ")" & vbLf
        Next
        Dim log As String = h.Run(script, Blank)
        Assert.Contains("[f11]    The sql statement is not executed for the limit of 10 SQL statements.", log)
        Assert.Equal("10", h.Sql("SELECT count(*) FROM t"))
    End Sub

    <Theory>
    <InlineData(-1)>
    <InlineData(31)>
    Public Sub MissingOrOldInstallDateFails(ByVal installedDaysAgo As Integer)
        Dim h As New WordReportHarness(installedDaysAgo)
        h.Sql("CREATE TABLE t (v INTEGER)")
        Dim log As String = h.Run("@a=EXECSQL() INSERT INTO t VALUES (1)", Blank)
        Assert.Contains("[a]    Failure.", log)
        Assert.Equal("0", h.Sql("SELECT count(*) FROM t"))
    End Sub

    <Fact>
    Public Sub WindowModeRunsWhenShownAndStaysOpen()
        Dim h As New WordReportHarness()
        h.Sql("CREATE TABLE t (v INTEGER)")
        Dim log As String = h.Run("@a=EXECSQL() INSERT INTO t VALUES (1)", Blank, "-w", 15000)
        Assert.Equal(-1, h.ExitCode) ' still open, so killed
        Assert.Contains("[a]    Success.", log)
        Assert.True(File.Exists(h.OutputFile))
    End Sub
End Class
