Option Strict Off
Option Explicit On

Module Startup
    ''' <summary>
    ''' Set by Main from the recognized file name before the install date is saved.
    ''' </summary>
    Public gstrAppName As String
    ''' <summary>
    ''' True only when the handle passed on the command line names an existing window.
    ''' </summary>
    Public gblnWindow As Boolean
    ''' <summary>
    ''' Returns nonzero when the handle identifies an existing window.
    ''' </summary>
    Public Declare Function IsWindow Lib "user32" (ByVal hWnd As Integer) As Integer

    ''' <summary>
    ''' Reads the command line word by word. "-C" and "-S" are flags, and the word at position 3
    ''' becomes the file name. The inner loop ends only once strGetWordInCmdLine moves lngPos past
    ''' the end of the string.
    ''' </summary>
    Public Sub ParserCmdLine(ByRef strCmdLine As String, ByRef blnSetup As Boolean, _
    ByRef strFileName As String)
        'Get the source path and file to be installed
        Dim lngPos As Integer
        Dim lngWordPos As Integer
        Dim varParam As Object
        Dim intParamNo As Short
        Dim blnFlyMode As Boolean

        intParamNo = 1
        Do While strCmdLine <> ""
            lngPos = 1
            Do While lngPos <= Len(strCmdLine)
                lngWordPos = lngPos
                varParam = strGetWordInCmdLine(strCmdLine, lngPos, True)
                If UCase(varParam) = "-C" Then
                    blnFlyMode = True
                ElseIf UCase(varParam) = "-S" Then
                    blnSetup = True
                Else
                    ' The same word once more, read the other way for quotes.
                    lngPos = lngWordPos
                    varParam = strGetWordInCmdLine(strCmdLine, lngPos, False)
                    Select Case intParamNo
                        ' intParamNo also counts flag words, so this is the third word overall,
                        ' not the third non-flag word.
                        Case 3
                            strFileName = CStr(varParam)
                    End Select
                End If
                intParamNo = intParamNo + 1
            Loop
            'No param or invalid param
            Exit Do
        Loop
        ' intParamNo starts at 1 and rises once per word, so 6 means at least five words. With
        ' fewer words, blnSetup is forced False even if both flags appeared.
        If intParamNo >= 6 Then
            blnSetup = blnFlyMode And blnSetup
        Else
            blnSetup = False
        End If
    End Sub

    ''' <summary>
    ''' Cuts the string at its first Chr(0); for example, "abc" &amp; Chr(0) &amp; "xyz" gives
    ''' "abc", and a string without one is returned unchanged.
    ''' </summary>
    Public Function StripTerminator(ByVal strString As String) As String
        Dim intZeroPos As Short

        intZeroPos = InStr(strString, Chr(0))
        If intZeroPos > 0 Then
            StripTerminator = Left(strString, intZeroPos - 1)
        Else
            StripTerminator = strString
        End If
    End Function

    Public Sub AddDirSep(ByRef strPathName As String)

        ' Checks the trimmed path but appends after RTrim only, so "C:\Temp  " becomes "C:\Temp\"
        ' while leading spaces stay.
        If Right(Trim(strPathName), Len("/")) <> "/" And Right(Trim(strPathName), Len("\")) <> "\" Then
            strPathName = RTrim(strPathName) & "\"
        End If
    End Sub
    ''' <summary>
    ''' Expects a mode flag, a window handle number and a file name. A first argument of "-C"
    ''' selects the install-date path, and anything else opens the setup form, provided the handle
    ''' is valid.
    ''' </summary>
    Public Sub Main(ByVal cmdArgs() As String)
        Dim blnSetup As Boolean = False
        Dim hWndMain As Integer
        Dim strAppPath As String = ""

        If cmdArgs.Length >= 3 Then
            If cmdArgs(0).ToUpper = "-C" Then
                blnSetup = True
            ElseIf Left(cmdArgs(0), 1) <> "-" Then
            End If
            If IsNumeric(cmdArgs(1)) Then
                ' With Option Strict Off, the numeric string converts implicitly to Integer.
                hWndMain = cmdArgs(1)
            End If
            ' Uppercased so the file-name comparisons below don't depend on case.
            strAppPath = cmdArgs(2).ToUpper
        End If
        ' hWndMain stays 0 when arguments are missing or non-numeric. IsWindow(0) returns 0, so
        ' such a run shows the error and ends.
        If IsWindow(hWndMain) = 0 Then
            gblnWindow = False
        Else
            gblnWindow = True
        End If
        If Not gblnWindow Then
            MsgBox("Error!" & vbCrLf & "You can not manually run this program.", MsgBoxStyle.Exclamation, "Setup")
            End
        End If
        If blnSetup And gblnWindow Then
            'Only create Shortcut in desktop and start menu
            If cmdArgs.Length = 0 Then
                MsgBox("Error!" & vbCrLf & "Invalid procedure call or argument.", MsgBoxStyle.Exclamation, "Setup")
                End
            End If
            ' Each recognized file name sets gstrAppName and saves the current time, formatted
            ' yyyyMMddHHmmss and encoded with that name. An unrecognized name saves nothing, and
            ' the result of SaveInstallDate is ignored.
            If strAppPath = "XLREPORTNET.DLL" Then
                gstrAppName = "XLReportNet"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            ElseIf strAppPath = "WDREPORTNET.DLL" Then
                gstrAppName = "WDReportNet"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            ElseIf strAppPath = "PTREPORTNET.DLL" Then
                gstrAppName = "PTReportNet"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            ElseIf strAppPath = "EXCELREPORT.EXE" Then
                gstrAppName = "XLReportGen"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            ElseIf strAppPath = "WORDREPORT.EXE" Then
                gstrAppName = "WDReportGen"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            ElseIf strAppPath = "PPTREPORT.EXE" Then
                gstrAppName = "PTReportGen"
                If SaveInstallDate(gstrAppName, strEncodeDate(Format(Now, "yyyyMMddHHmmss"), gstrAppName)) Then
                End If
            End If
        Else
            ' Any mode other than "-C" with a valid window handle shows SetupForm modally.
            Dim objSetupForm As New SetupForm
            objSetupForm.ShowDialog()
        End If
    End Sub
End Module
