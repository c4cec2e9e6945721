Imports System.IO
Imports System.Configuration
Imports System.Data.Common
Imports Word = Microsoft.Office.Interop.Word

Namespace WDReport
''' <summary>
''' The state of one script run (StartUp.wrf): the Word document, the log, the script reader's
''' position, the command-line parameters and the data sources of WordReport.exe.config.
''' </summary>
Public Class WRFile

    Public Application As Word.Application
    ' Read with members no single Word type has (WRFunction.GetWorksheet), hence Object.
    Public Document As Object
    Public ActualTemplateName As String = ""
    Public LogWriter As StreamWriter

    Public LineBuffer As String = ""
    Public LineCounter As Integer
    Public ReadFinished As Boolean
    Public SQLsCount As Integer

    ' NAME=VALUE arguments of the command line; {NAME} in SQL is replaced by VALUE.
    Public Parameters As New Dictionary(Of String, String)

    Public DataSources As ConnectionStringSettingsCollection = ConfigurationManager.ConnectionStrings
    Public Connection() As DbConnection
    Public DSConnected() As Boolean

    Public Function ReplaceParameters(ByVal strSQL As String, ByVal dicParameters As Dictionary(Of String, String)) As String
        For Each kv As KeyValuePair(Of String, String) In dicParameters
            strSQL = strSQL.Replace("{" & kv.Key & "}", kv.Value)
        Next
        Return strSQL
    End Function

    ' Opens every data source; one that fails is logged and left unconnected.
    Public Sub OpenDataSources()
        ReDim Connection(DataSources.Count - 1)
        ReDim DSConnected(DataSources.Count - 1)
        For i As Integer = 0 To DataSources.Count - 1
            Try
                Connection(i) = DbProviderFactories.GetFactory(DataSources(i).ProviderName).CreateConnection()
                Connection(i).ConnectionString = DataSources(i).ConnectionString
                Connection(i).Open()
                DSConnected(i) = True
            Catch ex As Exception
                WriteErrLog(LogWriter, "Can not connect to the data source """ & DataSources(i).Name & """.", ex.Message)
            End Try
        Next
    End Sub

    Public Sub CloseDataSources()
        If Connection Is Nothing Then Exit Sub
        For Each conn As DbConnection In Connection
            If conn IsNot Nothing Then conn.Dispose()
        Next
    End Sub

    Public Sub WriteLog(ByVal swLog As StreamWriter, ByVal strText As String, ByVal blnWithTime As Boolean)
        If swLog Is Nothing Then Exit Sub
        If blnWithTime Then strText = Now.ToString("yyyy-MM-dd HH:mm:ss") & "    " & strText
        swLog.WriteLine(strText)
        swLog.Flush()
    End Sub

    Public Sub WriteErrLog(ByVal swLog As StreamWriter, ByVal strMessage As String, ByVal strDetail As String)
        WriteLog(swLog, "Error: " & strMessage & IIf(strDetail = "", "", " " & strDetail), True)
    End Sub

    ' Shows the record count in the window, or logs it every intInterval records.
    Public Sub ShowProcessRecords(ByVal intCurrent As Integer, ByVal intTotal As Integer, ByVal intInterval As Integer)
        If isInWinMode Then
            frmRun.lblRecordCnt.Text = intCurrent.ToString("#,##0")
            System.Windows.Forms.Application.DoEvents()
        ElseIf intInterval > 0 AndAlso intCurrent Mod intInterval = 0 Then
            WriteLog(LogWriter, "[" & wdrFunction.FunctionLabel & "]    " & intCurrent & " of " & intTotal & " records processed.", True)
        End If
    End Sub

End Class
End Namespace
