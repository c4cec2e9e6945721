<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Friend Class SetupForm
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdNext As System.Windows.Forms.Button
	Public WithEvents lblWelcome As System.Windows.Forms.Label
	Public WithEvents lblMsg1 As System.Windows.Forms.Label
	Public WithEvents lblMsg2 As System.Windows.Forms.Label
	Public WithEvents lblMsg3 As System.Windows.Forms.Label
	Public WithEvents fraBackcolor As System.Windows.Forms.Panel
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SetupForm))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.fraBackcolor = New System.Windows.Forms.Panel()
        Me.lblWelcome = New System.Windows.Forms.Label()
        Me.lblMsg1 = New System.Windows.Forms.Label()
        Me.lblMsg2 = New System.Windows.Forms.Label()
        Me.lblMsg3 = New System.Windows.Forms.Label()
        Me.fraBackcolor.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(408, 326)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 22)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdNext
        '
        Me.cmdNext.BackColor = System.Drawing.SystemColors.Control
        Me.cmdNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdNext.Location = New System.Drawing.Point(328, 326)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdNext.Size = New System.Drawing.Size(73, 22)
        Me.cmdNext.TabIndex = 0
        Me.cmdNext.Text = "&Next >"
        Me.cmdNext.UseVisualStyleBackColor = False
        '
        'fraBackcolor
        '
        Me.fraBackcolor.BackColor = System.Drawing.SystemColors.Window
        Me.fraBackcolor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.fraBackcolor.Controls.Add(Me.lblWelcome)
        Me.fraBackcolor.Controls.Add(Me.lblMsg1)
        Me.fraBackcolor.Controls.Add(Me.lblMsg2)
        Me.fraBackcolor.Controls.Add(Me.lblMsg3)
        Me.fraBackcolor.Cursor = System.Windows.Forms.Cursors.Default
        Me.fraBackcolor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fraBackcolor.Location = New System.Drawing.Point(164, 0)
        Me.fraBackcolor.Name = "fraBackcolor"
        Me.fraBackcolor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fraBackcolor.Size = New System.Drawing.Size(330, 314)
        Me.fraBackcolor.TabIndex = 2
        '
        'lblWelcome
        '
        Me.lblWelcome.BackColor = System.Drawing.Color.Transparent
        Me.lblWelcome.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblWelcome.Font = New System.Drawing.Font("SimSun", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.lblWelcome.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblWelcome.Location = New System.Drawing.Point(11, 16)
        Me.lblWelcome.Name = "lblWelcome"
        Me.lblWelcome.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblWelcome.Size = New System.Drawing.Size(305, 49)
        Me.lblWelcome.TabIndex = 6
        Me.lblWelcome.Text = "Welcome to the Setup Wizard"
        '
        'lblMsg1
        '
        Me.lblMsg1.BackColor = System.Drawing.Color.Transparent
        Me.lblMsg1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMsg1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg1.Location = New System.Drawing.Point(11, 72)
        Me.lblMsg1.Name = "lblMsg1"
        Me.lblMsg1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMsg1.Size = New System.Drawing.Size(305, 25)
        Me.lblMsg1.TabIndex = 5
        Me.lblMsg1.Text = "This will install [AppName] on your computer." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'lblMsg2
        '
        Me.lblMsg2.BackColor = System.Drawing.Color.Transparent
        Me.lblMsg2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMsg2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg2.Location = New System.Drawing.Point(11, 104)
        Me.lblMsg2.Name = "lblMsg2"
        Me.lblMsg2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMsg2.Size = New System.Drawing.Size(305, 33)
        Me.lblMsg2.TabIndex = 4
        Me.lblMsg2.Text = "It is recommended that you close all other application before continuing."
        '
        'lblMsg3
        '
        Me.lblMsg3.BackColor = System.Drawing.Color.Transparent
        Me.lblMsg3.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMsg3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsg3.Location = New System.Drawing.Point(11, 144)
        Me.lblMsg3.Name = "lblMsg3"
        Me.lblMsg3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMsg3.Size = New System.Drawing.Size(305, 25)
        Me.lblMsg3.TabIndex = 3
        Me.lblMsg3.Text = "Click Next to continue, or Cancel to exit Setup."
        '
        'SetupForm
        '
        Me.AcceptButton = Me.cmdNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(495, 358)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.fraBackcolor)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 30)
        Me.Name = "SetupForm"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = "Setup"
        Me.fraBackcolor.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
#End Region 
End Class
