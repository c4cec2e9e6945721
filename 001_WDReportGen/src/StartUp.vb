Option Explicit On

Imports System.IO
Imports System.Configuration
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' WordReport.exe SCRIPT TEMPLATE OUTPUT [-w] [NAME=VALUE ...]: fills the Word template by the
''' functions of the script and saves it as OUTPUT. The log is written beside the script.
''' </summary>
Module StartUp
    Public wrf As WRFile
    Public wdrFunction As WRFunction
    Public recordIntervalInLog As Double ' above 1 a record count, up to 1 a share of the records
    Public isInWinMode As Boolean
    Public isExpired As Boolean

    Private strOutputName As String

    Public Sub Main(ByVal cmdArgs() As String)
        If cmdArgs.Length < 3 Then
            Console.Error.WriteLine("Usage: WordReport.exe SCRIPT TEMPLATE OUTPUT [-w] [NAME=VALUE ...]")
            Environment.ExitCode = 1
            Exit Sub
        End If

        wrf = New WRFile
        wdrFunction = New WRFunction
        For i As Integer = 3 To cmdArgs.Length - 1
            If UCase(cmdArgs(i)) = "-W" Then
                isInWinMode = True
            ElseIf InStr(cmdArgs(i), "=") > 1 Then
                wrf.Parameters(Left(cmdArgs(i), InStr(cmdArgs(i), "=") - 1)) = Mid(cmdArgs(i), InStr(cmdArgs(i), "=") + 1)
            End If
        Next
        Dim strScriptName As String = Path.GetFullPath(cmdArgs(0))
        wrf.ActualTemplateName = Path.GetFullPath(cmdArgs(1))
        strOutputName = Path.GetFullPath(cmdArgs(2))
        recordIntervalInLog = Val(ConfigurationManager.AppSettings("RecordIntervalInLog"))

        wrf.LogWriter = New StreamWriter(Path.ChangeExtension(strScriptName, ".log"), False)
        Try
            wrf.WriteLog(wrf.LogWriter, "WordReport " & Join(cmdArgs, " "), True)
            isExpired = IsInstallExpired()
            If isExpired Then
                wrf.WriteErrLog(wrf.LogWriter, "The trial period has expired or the product is not installed.", "")
            End If
            wrf.Application = New Word.Application
            wrf.Document = wrf.Application.Documents.Open(wrf.ActualTemplateName)
            wrf.OpenDataSources()
            If isInWinMode Then
                frmRun.txtText.Text = File.ReadAllText(strScriptName)
                System.Windows.Forms.Application.Run(frmRun)
            Else
                Using srScript As New StreamReader(strScriptName)
                    RunScript(srScript)
                End Using
            End If
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to run the script.", ex.Message)
        Finally
            wrf.CloseDataSources()
            If wrf.Document IsNot Nothing Then wrf.Document.Close(False)
            If wrf.Application IsNot Nothing Then wrf.Application.Quit()
            wrf.LogWriter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the functions of the script one by one, from the reader or, in window mode, from
    ''' frmRun's text, and saves the output.
    ''' </summary>
    Friend Sub RunScript(ByVal srScript As StreamReader)
        Do Until wrf.ReadFinished
            wdrFunction.GetFunction(srScript, If(isInWinMode, frmRun.txtText, Nothing))
            If wdrFunction.IsReady Then wdrFunction.Execute()
            If isInWinMode Then System.Windows.Forms.Application.DoEvents()
        Loop
        wrf.Document.SaveAs(strOutputName)
        wrf.WriteLog(wrf.LogWriter, "Saved """ & strOutputName & """.", True)
    End Sub

    ''' <summary>
    ''' True when the install date that instdll saved is missing, does not decode or lies more
    ''' than 30 days back.
    ''' </summary>
    Private Function IsInstallExpired() As Boolean
        Try
            Dim strDate As String = strDecodeDate(GetSettingString(HKEY_LOCAL_MACHINE, "SOFTWARE\VelneFen\WDReportGen\Install", "Date", ""), "WDReportGen")
            Dim dblDays As Double = (Now - Date.ParseExact(strDate, "yyyyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)).TotalDays
            Return dblDays > 30
        Catch ex As Exception
            Return True
        End Try
    End Function
End Module
