Option Strict Off
Option Explicit On
Friend Class SetupForm
	Inherits System.Windows.Forms.Form
	
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Me.Close()

    End Sub

	Private Sub cmdNext_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNext.Click
		Dim strMsg As String
		If Not Startup.gblnWindow Then
			strMsg = "Error!" & vbCrLf & "You can not manually run this program."
			MsgBox(strMsg, MsgBoxStyle.Exclamation, "Setup")
			Me.Close()
		Else
			strMsg = "Error!" & vbCrLf & "Fatal error during installation."
			MsgBox(strMsg, MsgBoxStyle.Exclamation, "Setup")
			Me.Close()
		End If
	End Sub
	
	Private Sub frmSetup_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		If Startup.gstrAppName = "" Then
			Startup.gstrAppName = "Application"
		End If 
		lblWelcome.Text = "Welcome to the " & Startup.gstrAppName & " Setup Wizard"
		lblMsg1.Text = "This will install " & Startup.gstrAppName & " on your computer."
	End Sub
End Class
