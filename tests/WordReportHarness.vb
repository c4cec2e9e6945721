Imports System.Data.Odbc
Imports System.IO
Imports System.Runtime.InteropServices

' For the WordReport tests: a temporary folder with an SQLite database behind the DSN
' WDReportExample (of WordReport.exe.config) in an odbc.ini of its own, a registry of its own
' where instdll installs the date, and runs of WordReport.exe on a script and a template.
Public Class WordReportHarness
    Public ReadOnly Dir As String = NewTempDir()
    Public ReadOnly Env As New Dictionary(Of String, String)
    Public ReadOnly Property TemplateFile As String = Path.Combine(Dir, "template.xml")
    Public ReadOnly Property OutputFile As String = Path.Combine(Dir, "output.xml")
    Public ExitCode As Integer

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal display As IntPtr) As IntPtr

    ' installedDaysAgo: -1 leaves the product not installed; above 0 runs instdll under faketime.
    Public Sub New(Optional ByVal installedDaysAgo As Integer = 0)
        File.WriteAllText(Path.Combine(Dir, "odbc.ini"), "[WDReportExample]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Path.Combine(Dir, "example.db") & vbLf)
        Env("ODBCINI") = Path.Combine(Dir, "odbc.ini")
        Env("MONO_REGISTRY_PATH") = Path.Combine(Dir, "registry")
        If installedDaysAgo < 0 Then Return
        Dim instEnv As New Dictionary(Of String, String)(Env)
        If installedDaysAgo > 0 Then
            instEnv("LD_PRELOAD") = Directory.GetDirectories("/usr/lib").Select(Function(d) Path.Combine(d, "faketime", "libfaketime.so.1")).First(AddressOf File.Exists)
            instEnv("FAKETIME") = "-" & installedDaysAgo & "d"
        End If
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        If display = IntPtr.Zero Then Throw New Exception("No X display: start Xvfb and set DISPLAY")
        Dim rootWindow As IntPtr = XDefaultRootWindow(display)
        If RunProgram(ExePath("003_instdll", "instdll.exe"), "-C " & rootWindow.ToInt64() & " WORDREPORT.EXE", instEnv) <> 0 Then
            Throw New Exception("instdll failed")
        End If
    End Sub

    ' Runs one SQL statement on the database; returns the first value of a query.
    Public Function Sql(ByVal text As String) As String
        Using conn As New OdbcConnection("Driver=SQLite3;Database=" & Path.Combine(Dir, "example.db"))
            conn.Open()
            Using cmd As New OdbcCommand(text, conn)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ' Writes report.wdr and the template, runs WordReport.exe report.wdr template output ARGS and
    ' returns report.log.
    Public Function Run(ByVal script As String, ByVal template As String, Optional ByVal args As String = "", Optional ByVal timeoutMs As Integer = 60000) As String
        File.WriteAllText(Path.Combine(Dir, "report.wdr"), script)
        File.WriteAllText(TemplateFile, template)
        ExitCode = RunProgram(ExePath("001_WDReportGen", "WordReport.exe"), String.Format("""{0}"" ""{1}"" ""{2}"" {3}", Path.Combine(Dir, "report.wdr"), TemplateFile, OutputFile, args), Env, timeoutMs)
        Return File.ReadAllText(Path.Combine(Dir, "report.log"))
    End Function

    ' The output file's text without its line breaks.
    Public ReadOnly Property Output As String
        Get
            Return File.ReadAllText(OutputFile).Replace(vbLf, "")
        End Get
    End Property
End Class
