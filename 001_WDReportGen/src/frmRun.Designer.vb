<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRun
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtText = New System.Windows.Forms.RichTextBox()
        Me.pnlStatus = New System.Windows.Forms.Panel()
        Me.lblSQLsCaption = New System.Windows.Forms.Label()
        Me.lblSQLsCount = New System.Windows.Forms.Label()
        Me.lblFunctionCaption = New System.Windows.Forms.Label()
        Me.lblFunctionNo = New System.Windows.Forms.Label()
        Me.lblRecordCaption = New System.Windows.Forms.Label()
        Me.lblRecordCnt = New System.Windows.Forms.Label()
        Me.pnlStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtText
        '
        Me.txtText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtText.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.txtText.Name = "txtText"
        Me.txtText.ReadOnly = True
        Me.txtText.WordWrap = False
        '
        'pnlStatus
        '
        Me.pnlStatus.Controls.Add(Me.lblSQLsCaption)
        Me.pnlStatus.Controls.Add(Me.lblSQLsCount)
        Me.pnlStatus.Controls.Add(Me.lblFunctionCaption)
        Me.pnlStatus.Controls.Add(Me.lblFunctionNo)
        Me.pnlStatus.Controls.Add(Me.lblRecordCaption)
        Me.pnlStatus.Controls.Add(Me.lblRecordCnt)
        Me.pnlStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlStatus.Height = 28
        Me.pnlStatus.Name = "pnlStatus"
        '
        'lblSQLsCaption
        '
        Me.lblSQLsCaption.Location = New System.Drawing.Point(8, 6)
        Me.lblSQLsCaption.Size = New System.Drawing.Size(70, 16)
        Me.lblSQLsCaption.Text = "Functions:"
        '
        'lblSQLsCount
        '
        Me.lblSQLsCount.Location = New System.Drawing.Point(80, 6)
        Me.lblSQLsCount.Name = "lblSQLsCount"
        Me.lblSQLsCount.Size = New System.Drawing.Size(60, 16)
        Me.lblSQLsCount.Text = "0"
        '
        'lblFunctionCaption
        '
        Me.lblFunctionCaption.Location = New System.Drawing.Point(150, 6)
        Me.lblFunctionCaption.Size = New System.Drawing.Size(60, 16)
        Me.lblFunctionCaption.Text = "Function:"
        '
        'lblFunctionNo
        '
        Me.lblFunctionNo.Location = New System.Drawing.Point(212, 6)
        Me.lblFunctionNo.Name = "lblFunctionNo"
        Me.lblFunctionNo.Size = New System.Drawing.Size(150, 16)
        '
        'lblRecordCaption
        '
        Me.lblRecordCaption.Location = New System.Drawing.Point(370, 6)
        Me.lblRecordCaption.Size = New System.Drawing.Size(60, 16)
        Me.lblRecordCaption.Text = "Records:"
        '
        'lblRecordCnt
        '
        Me.lblRecordCnt.Location = New System.Drawing.Point(432, 6)
        Me.lblRecordCnt.Name = "lblRecordCnt"
        Me.lblRecordCnt.Size = New System.Drawing.Size(80, 16)
        Me.lblRecordCnt.Text = "0"
        '
        'frmRun
        '
        Me.ClientSize = New System.Drawing.Size(600, 400)
        Me.Controls.Add(Me.txtText)
        Me.Controls.Add(Me.pnlStatus)
        Me.Name = "frmRun"
        Me.Text = "WordReport"
        Me.pnlStatus.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents txtText As System.Windows.Forms.RichTextBox
    Friend WithEvents pnlStatus As System.Windows.Forms.Panel
    Friend WithEvents lblSQLsCaption As System.Windows.Forms.Label
    Friend WithEvents lblSQLsCount As System.Windows.Forms.Label
    Friend WithEvents lblFunctionCaption As System.Windows.Forms.Label
    Friend WithEvents lblFunctionNo As System.Windows.Forms.Label
    Friend WithEvents lblRecordCaption As System.Windows.Forms.Label
    Friend WithEvents lblRecordCnt As System.Windows.Forms.Label
End Class
