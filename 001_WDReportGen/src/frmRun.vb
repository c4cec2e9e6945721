''' <summary>
''' Window mode (-w): shows the script, the number of functions run, the current function's label
''' and its record count. It runs the script once shown and stays open until closed.
''' </summary>
Public Class frmRun

    Private Sub frmRun_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            RunScript(Nothing)
        Catch ex As Exception
            wrf.WriteErrLog(wrf.LogWriter, "Failed to run the script.", ex.Message)
        End Try
        Me.Text = "WordReport - finished"
    End Sub

End Class
