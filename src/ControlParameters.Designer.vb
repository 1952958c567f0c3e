<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ControlParameters
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ControlUpdate1 = New Ixtelix.Obolus.Controls.ControlUpdate()
        Me.ControlCollapsible1 = New Ixtelix.Obolus.Controls.ControlCollapsible()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(39, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Label1"
        '
        'ControlUpdate1
        '
        Me.ControlUpdate1.BackColor = System.Drawing.Color.White
        Me.ControlUpdate1.BackgroundColor = 16777215
        Me.ControlUpdate1.Dock = System.Windows.Forms.DockStyle.Top
        Me.ControlUpdate1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ControlUpdate1.ForegroundColor = -2147483630
        Me.ControlUpdate1.Location = New System.Drawing.Point(0, 13)
        Me.ControlUpdate1.Name = "ControlUpdate1"
        Me.ControlUpdate1.Padding = New System.Windows.Forms.Padding(3)
        Me.ControlUpdate1.Size = New System.Drawing.Size(412, 64)
        Me.ControlUpdate1.TabIndex = 3
        '
        'ControlCollapsible1
        '
        Me.ControlCollapsible1.AutoScroll = True
        Me.ControlCollapsible1.AutoSize = True
        Me.ControlCollapsible1.BackColor = System.Drawing.Color.White
        Me.ControlCollapsible1.BackgroundColor = 16777215
        Me.ControlCollapsible1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ControlCollapsible1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ControlCollapsible1.ForegroundColor = -2147483630
        Me.ControlCollapsible1.Location = New System.Drawing.Point(0, 77)
        Me.ControlCollapsible1.Margin = New System.Windows.Forms.Padding(0)
        Me.ControlCollapsible1.MinimumSize = New System.Drawing.Size(150, 0)
        Me.ControlCollapsible1.Name = "ControlCollapsible1"
        Me.ControlCollapsible1.Size = New System.Drawing.Size(412, 546)
        Me.ControlCollapsible1.TabIndex = 4
        '
        'ControlParameters
        '
        Me.AllowDrop = True
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.ControlCollapsible1)
        Me.Controls.Add(Me.ControlUpdate1)
        Me.Controls.Add(Me.Label1)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.Name = "ControlParameters"
        Me.Size = New System.Drawing.Size(412, 623)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ControlUpdate1 As Ixtelix.Obolus.Controls.ControlUpdate
    Friend WithEvents ControlCollapsible1 As Ixtelix.Obolus.Controls.ControlCollapsible
End Class
