<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_AppSettings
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
        Me.components = New System.ComponentModel.Container()
        Me.L_Dummy = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PAN_CmdButtons = New System.Windows.Forms.Panel()
        Me.CMD_SettingsImport = New System.Windows.Forms.Button()
        Me.CMD_SettingsExport = New System.Windows.Forms.Button()
        Me.PG_AppSettings = New System.Windows.Forms.PropertyGrid()
        Me.L_HMapMain_DrawEdit = New System.Windows.Forms.Label()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1.SuspendLayout()
        Me.PAN_CmdButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'L_Dummy
        '
        Me.L_Dummy.BackColor = System.Drawing.SystemColors.Control
        Me.L_Dummy.Dock = System.Windows.Forms.DockStyle.Top
        Me.L_Dummy.Location = New System.Drawing.Point(0, 0)
        Me.L_Dummy.Name = "L_Dummy"
        Me.L_Dummy.Size = New System.Drawing.Size(272, 3)
        Me.L_Dummy.TabIndex = 16
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.PG_AppSettings)
        Me.Panel1.Controls.Add(Me.PAN_CmdButtons)
        Me.Panel1.Controls.Add(Me.L_HMapMain_DrawEdit)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(272, 525)
        Me.Panel1.TabIndex = 17
        '
        'PAN_CmdButtons
        '
        Me.PAN_CmdButtons.Controls.Add(Me.CMD_SettingsImport)
        Me.PAN_CmdButtons.Controls.Add(Me.CMD_SettingsExport)
        Me.PAN_CmdButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PAN_CmdButtons.Location = New System.Drawing.Point(0, 497)
        Me.PAN_CmdButtons.Name = "PAN_CmdButtons"
        Me.PAN_CmdButtons.Size = New System.Drawing.Size(272, 28)
        Me.PAN_CmdButtons.TabIndex = 4
        '
        'CMD_SettingsImport
        '
        Me.CMD_SettingsImport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_SettingsImport.Location = New System.Drawing.Point(126, 2)
        Me.CMD_SettingsImport.Name = "CMD_SettingsImport"
        Me.CMD_SettingsImport.Size = New System.Drawing.Size(144, 24)
        Me.CMD_SettingsImport.TabIndex = 1
        Me.CMD_SettingsImport.Text = "Import"
        Me.TTMain.SetToolTip(Me.CMD_SettingsImport, "Import application settings to XML-File.")
        Me.CMD_SettingsImport.UseVisualStyleBackColor = True
        '
        'CMD_SettingsExport
        '
        Me.CMD_SettingsExport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.CMD_SettingsExport.Location = New System.Drawing.Point(2, 2)
        Me.CMD_SettingsExport.Name = "CMD_SettingsExport"
        Me.CMD_SettingsExport.Size = New System.Drawing.Size(118, 24)
        Me.CMD_SettingsExport.TabIndex = 0
        Me.CMD_SettingsExport.Text = "Export"
        Me.TTMain.SetToolTip(Me.CMD_SettingsExport, "Export application settings to XML-File.")
        Me.CMD_SettingsExport.UseVisualStyleBackColor = True
        '
        'PG_AppSettings
        '
        Me.PG_AppSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_AppSettings.Location = New System.Drawing.Point(0, 18)
        Me.PG_AppSettings.Name = "PG_AppSettings"
        Me.PG_AppSettings.PropertySort = System.Windows.Forms.PropertySort.Categorized
        Me.PG_AppSettings.Size = New System.Drawing.Size(272, 479)
        Me.PG_AppSettings.TabIndex = 3
        Me.PG_AppSettings.ToolbarVisible = False
        '
        'L_HMapMain_DrawEdit
        '
        Me.L_HMapMain_DrawEdit.BackColor = System.Drawing.SystemColors.ControlDark
        Me.L_HMapMain_DrawEdit.Dock = System.Windows.Forms.DockStyle.Top
        Me.L_HMapMain_DrawEdit.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.L_HMapMain_DrawEdit.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.L_HMapMain_DrawEdit.Location = New System.Drawing.Point(0, 0)
        Me.L_HMapMain_DrawEdit.Margin = New System.Windows.Forms.Padding(0)
        Me.L_HMapMain_DrawEdit.Name = "L_HMapMain_DrawEdit"
        Me.L_HMapMain_DrawEdit.Size = New System.Drawing.Size(272, 18)
        Me.L_HMapMain_DrawEdit.TabIndex = 2
        Me.L_HMapMain_DrawEdit.Text = "Application Settings"
        '
        'UC_AppSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.L_Dummy)
        Me.Name = "UC_AppSettings"
        Me.Size = New System.Drawing.Size(272, 528)
        Me.Panel1.ResumeLayout(False)
        Me.PAN_CmdButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents L_Dummy As System.Windows.Forms.Label
    Friend WithEvents PG_AppSettings As System.Windows.Forms.PropertyGrid
    Friend WithEvents L_HMapMain_DrawEdit As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents PAN_CmdButtons As System.Windows.Forms.Panel
    Friend WithEvents CMD_SettingsImport As System.Windows.Forms.Button
    Friend WithEvents TTMain As System.Windows.Forms.ToolTip
    Friend WithEvents CMD_SettingsExport As System.Windows.Forms.Button


End Class
