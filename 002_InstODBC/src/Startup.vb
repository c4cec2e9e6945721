''' <summary>
''' Registers a system ODBC data source from command-line arguments. Main reads a DSN name, a driver
''' name and an optional database path, builds a null-separated attribute list and passes it to
''' SQLConfigDataSource with no parent window. A message box then reports the result.
''' </summary>
Module Startup
    Private Const ODBC_ADD_SYS_DSN As Short = 4
    Private Const vbAPINull As Integer = 0
    Private Declare Unicode Function SQLConfigDataSource Lib "ODBCCP32.DLL" Alias "SQLConfigDataSourceW" (ByVal hwndParent As Integer, ByVal fRequest As Integer, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszDriver As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal lpszAttributes As String) As Integer
    <STAThread()> _
    Public Sub Main(ByVal cmdArgs As String())
        Dim bCheck As Short
        Dim DSNName As String = ""
        Dim Driver As String = ""
        Dim DBQ As String = ""
        Try
            ' With fewer than two arguments Driver stays empty, so the usage text is shown.
            If cmdArgs.Length >= 2 Then
                DSNName = cmdArgs(0)
                Driver = cmdArgs(1)
                If cmdArgs.Length >= 3 Then
                    DBQ = cmdArgs(2)
                End If
            End If
            If Driver = "" Then
                MsgBox("Create an ODBC DSN for Microsoft Access" & vbCrLf & _
                        "Usage: instodbc dsname driver [database]", _
                        MsgBoxStyle.Information, "InstODBC")
                Exit Try
            End If
            Dim attrib As String
            If DBQ = "" Then
                ' Each key=value pair ends in a null character, for example "DSN=Sales" followed
                ' by a null.
                attrib = "DSN=" & DSNName & vbNullChar
            Else
                attrib = "DSN=" & DSNName & vbNullChar & _
                            "DBQ=" & DBQ & vbNullChar
            End If
            ' A nonzero return means the DSN was created.
            bCheck = SQLConfigDataSource(vbAPINull, _
                        ODBC_ADD_SYS_DSN, _
                        Driver, _
                        attrib)
        Catch ex As Exception
        Finally
            ' Finally runs after the usage exit and after any caught exception too, and both leave
            ' bCheck at zero, so they also show the failure message.
            If bCheck Then
                MsgBox("ODBC DSN """ & DSNName & """ was successfully created.", MsgBoxStyle.Information, "InstODBC")
            Else
                MsgBox("Failed to create ODBC DSN """ & DSNName & """." & vbCrLf & _
                        "Please create it manually.", _
                        MsgBoxStyle.Information, "InstODBC")
            End If
        End Try
    End Sub
End Module
