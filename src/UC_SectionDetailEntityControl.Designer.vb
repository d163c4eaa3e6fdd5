<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UC_SectionDetailEntityControl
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UC_SectionDetailEntityControl))
        Me.L_Dummy = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.PAN_SectionDisplayResults = New System.Windows.Forms.Panel()
        Me.TSTRIP_SectionDisplayResults = New System.Windows.Forms.ToolStrip()
        Me.TSTRIP_SDR_UpdateDisplay = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSTRIP_SDR_3DIntersectionsCreate = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SDR_3DIntersectionsDelete = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.TSTRIP_SDR_ExportCoords = New System.Windows.Forms.ToolStripButton()
        Me.Label48 = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PAN_SectionPosition = New System.Windows.Forms.Panel()
        Me.PAN_AnkerRotateImage = New System.Windows.Forms.Panel()
        Me.IMG_AnkerRotateImage = New System.Windows.Forms.PictureBox()
        Me.TSTRIP_SectionPositionEdit = New System.Windows.Forms.ToolStrip()
        Me.CMD_ItemSelect = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CMD_ItemRotateZP = New System.Windows.Forms.ToolStripButton()
        Me.CMD_ItemRotateZM = New System.Windows.Forms.ToolStripButton()
        Me.CMD_ItemRotateXP = New System.Windows.Forms.ToolStripButton()
        Me.CMD_ItemRotateXM = New System.Windows.Forms.ToolStripButton()
        Me.TXT_DeltaAngle = New System.Windows.Forms.ToolStripTextBox()
        Me.TSTRIP_SectionPosition = New System.Windows.Forms.ToolStrip()
        Me.TSTRIP_SP_Insert = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SP_Copy = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SP_Alignment = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SP_RenumberStationID = New System.Windows.Forms.ToolStripButton()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.PAN_Dist1 = New System.Windows.Forms.Panel()
        Me.PAN_SectionDetailBorder = New System.Windows.Forms.Panel()
        Me.TSTRIP_SectionDetailBorder = New System.Windows.Forms.ToolStrip()
        Me.TSTRIP_SDB_Insert = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SDB_Copy = New System.Windows.Forms.ToolStripButton()
        Me.TSTRIP_SDB_CreateNewFromPosition = New System.Windows.Forms.ToolStripButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1.SuspendLayout()
        Me.PAN_SectionDisplayResults.SuspendLayout()
        Me.TSTRIP_SectionDisplayResults.SuspendLayout()
        Me.PAN_SectionPosition.SuspendLayout()
        Me.PAN_AnkerRotateImage.SuspendLayout()
        CType(Me.IMG_AnkerRotateImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TSTRIP_SectionPositionEdit.SuspendLayout()
        Me.TSTRIP_SectionPosition.SuspendLayout()
        Me.PAN_SectionDetailBorder.SuspendLayout()
        Me.TSTRIP_SectionDetailBorder.SuspendLayout()
        Me.SuspendLayout()
        '
        'L_Dummy
        '
        Me.L_Dummy.BackColor = System.Drawing.SystemColors.Control
        Me.L_Dummy.Dock = System.Windows.Forms.DockStyle.Top
        Me.L_Dummy.Location = New System.Drawing.Point(0, 0)
        Me.L_Dummy.Name = "L_Dummy"
        Me.L_Dummy.Size = New System.Drawing.Size(289, 3)
        Me.L_Dummy.TabIndex = 15
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.PAN_SectionDisplayResults)
        Me.Panel1.Controls.Add(Me.Panel2)
        Me.Panel1.Controls.Add(Me.PAN_SectionPosition)
        Me.Panel1.Controls.Add(Me.PAN_Dist1)
        Me.Panel1.Controls.Add(Me.PAN_SectionDetailBorder)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 3)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(289, 600)
        Me.Panel1.TabIndex = 16
        '
        'PAN_SectionDisplayResults
        '
        Me.PAN_SectionDisplayResults.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_SectionDisplayResults.Controls.Add(Me.TSTRIP_SectionDisplayResults)
        Me.PAN_SectionDisplayResults.Controls.Add(Me.Label48)
        Me.PAN_SectionDisplayResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PAN_SectionDisplayResults.Location = New System.Drawing.Point(0, 297)
        Me.PAN_SectionDisplayResults.Name = "PAN_SectionDisplayResults"
        Me.PAN_SectionDisplayResults.Size = New System.Drawing.Size(289, 303)
        Me.PAN_SectionDisplayResults.TabIndex = 13
        '
        'TSTRIP_SectionDisplayResults
        '
        Me.TSTRIP_SectionDisplayResults.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TSTRIP_SectionDisplayResults.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSTRIP_SDR_UpdateDisplay, Me.ToolStripSeparator3, Me.TSTRIP_SDR_3DIntersectionsCreate, Me.TSTRIP_SDR_3DIntersectionsDelete, Me.ToolStripSeparator2, Me.TSTRIP_SDR_ExportCoords})
        Me.TSTRIP_SectionDisplayResults.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.TSTRIP_SectionDisplayResults.Location = New System.Drawing.Point(0, 18)
        Me.TSTRIP_SectionDisplayResults.Name = "TSTRIP_SectionDisplayResults"
        Me.TSTRIP_SectionDisplayResults.Size = New System.Drawing.Size(287, 65)
        Me.TSTRIP_SectionDisplayResults.TabIndex = 4
        '
        'TSTRIP_SDR_UpdateDisplay
        '
        Me.TSTRIP_SDR_UpdateDisplay.Image = CType(resources.GetObject("TSTRIP_SDR_UpdateDisplay.Image"), System.Drawing.Image)
        Me.TSTRIP_SDR_UpdateDisplay.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDR_UpdateDisplay.Name = "TSTRIP_SDR_UpdateDisplay"
        Me.TSTRIP_SDR_UpdateDisplay.Size = New System.Drawing.Size(65, 20)
        Me.TSTRIP_SDR_UpdateDisplay.Text = "Update"
        Me.TSTRIP_SDR_UpdateDisplay.ToolTipText = resources.GetString("TSTRIP_SDR_UpdateDisplay.ToolTipText")
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 23)
        '
        'TSTRIP_SDR_3DIntersectionsCreate
        '
        Me.TSTRIP_SDR_3DIntersectionsCreate.Image = CType(resources.GetObject("TSTRIP_SDR_3DIntersectionsCreate.Image"), System.Drawing.Image)
        Me.TSTRIP_SDR_3DIntersectionsCreate.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDR_3DIntersectionsCreate.Name = "TSTRIP_SDR_3DIntersectionsCreate"
        Me.TSTRIP_SDR_3DIntersectionsCreate.Size = New System.Drawing.Size(146, 20)
        Me.TSTRIP_SDR_3DIntersectionsCreate.Text = "3D Intersections create"
        Me.TSTRIP_SDR_3DIntersectionsCreate.ToolTipText = "Create 3D-Intersections of selected objects."
        '
        'TSTRIP_SDR_3DIntersectionsDelete
        '
        Me.TSTRIP_SDR_3DIntersectionsDelete.Image = CType(resources.GetObject("TSTRIP_SDR_3DIntersectionsDelete.Image"), System.Drawing.Image)
        Me.TSTRIP_SDR_3DIntersectionsDelete.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDR_3DIntersectionsDelete.Name = "TSTRIP_SDR_3DIntersectionsDelete"
        Me.TSTRIP_SDR_3DIntersectionsDelete.Size = New System.Drawing.Size(146, 20)
        Me.TSTRIP_SDR_3DIntersectionsDelete.Text = "3D Intersections delete"
        Me.TSTRIP_SDR_3DIntersectionsDelete.ToolTipText = "Erase all objects created by the 3D-Intersections function." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "(All entities of type 3D-solid on the layer f" & _
    "or 3D-Intersections)"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 23)
        '
        'TSTRIP_SDR_ExportCoords
        '
        Me.TSTRIP_SDR_ExportCoords.Image = CType(resources.GetObject("TSTRIP_SDR_ExportCoords.Image"), System.Drawing.Image)
        Me.TSTRIP_SDR_ExportCoords.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDR_ExportCoords.Name = "TSTRIP_SDR_ExportCoords"
        Me.TSTRIP_SDR_ExportCoords.Size = New System.Drawing.Size(127, 20)
        Me.TSTRIP_SDR_ExportCoords.Text = "Export Coordinates"
        Me.TSTRIP_SDR_ExportCoords.ToolTipText = "Create a list of coordinates as CSV-File"
        '
        'Label48
        '
        Me.Label48.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label48.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label48.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label48.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label48.Location = New System.Drawing.Point(0, 0)
        Me.Label48.Margin = New System.Windows.Forms.Padding(0)
        Me.Label48.Name = "Label48"
        Me.Label48.Size = New System.Drawing.Size(287, 18)
        Me.Label48.TabIndex = 3
        Me.Label48.Text = "Section Display Results"
        '
        'Panel2
        '
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel2.Location = New System.Drawing.Point(0, 293)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(289, 4)
        Me.Panel2.TabIndex = 15
        '
        'PAN_SectionPosition
        '
        Me.PAN_SectionPosition.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_SectionPosition.Controls.Add(Me.PAN_AnkerRotateImage)
        Me.PAN_SectionPosition.Controls.Add(Me.TSTRIP_SectionPositionEdit)
        Me.PAN_SectionPosition.Controls.Add(Me.TSTRIP_SectionPosition)
        Me.PAN_SectionPosition.Controls.Add(Me.Label46)
        Me.PAN_SectionPosition.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_SectionPosition.Location = New System.Drawing.Point(0, 46)
        Me.PAN_SectionPosition.Name = "PAN_SectionPosition"
        Me.PAN_SectionPosition.Size = New System.Drawing.Size(289, 247)
        Me.PAN_SectionPosition.TabIndex = 11
        '
        'PAN_AnkerRotateImage
        '
        Me.PAN_AnkerRotateImage.Controls.Add(Me.IMG_AnkerRotateImage)
        Me.PAN_AnkerRotateImage.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_AnkerRotateImage.Location = New System.Drawing.Point(0, 89)
        Me.PAN_AnkerRotateImage.Name = "PAN_AnkerRotateImage"
        Me.PAN_AnkerRotateImage.Size = New System.Drawing.Size(287, 165)
        Me.PAN_AnkerRotateImage.TabIndex = 7
        '
        'IMG_AnkerRotateImage
        '
        Me.IMG_AnkerRotateImage.Dock = System.Windows.Forms.DockStyle.Left
        Me.IMG_AnkerRotateImage.Image = CType(resources.GetObject("IMG_AnkerRotateImage.Image"), System.Drawing.Image)
        Me.IMG_AnkerRotateImage.Location = New System.Drawing.Point(0, 0)
        Me.IMG_AnkerRotateImage.Name = "IMG_AnkerRotateImage"
        Me.IMG_AnkerRotateImage.Size = New System.Drawing.Size(176, 165)
        Me.IMG_AnkerRotateImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.IMG_AnkerRotateImage.TabIndex = 2
        Me.IMG_AnkerRotateImage.TabStop = False
        '
        'TSTRIP_SectionPositionEdit
        '
        Me.TSTRIP_SectionPositionEdit.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMD_ItemSelect, Me.ToolStripSeparator1, Me.CMD_ItemRotateZP, Me.CMD_ItemRotateZM, Me.CMD_ItemRotateXP, Me.CMD_ItemRotateXM, Me.TXT_DeltaAngle})
        Me.TSTRIP_SectionPositionEdit.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.TSTRIP_SectionPositionEdit.Location = New System.Drawing.Point(0, 64)
        Me.TSTRIP_SectionPositionEdit.Name = "TSTRIP_SectionPositionEdit"
        Me.TSTRIP_SectionPositionEdit.Size = New System.Drawing.Size(287, 25)
        Me.TSTRIP_SectionPositionEdit.TabIndex = 6
        '
        'CMD_ItemSelect
        '
        Me.CMD_ItemSelect.AutoSize = False
        Me.CMD_ItemSelect.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemSelect.Image = CType(resources.GetObject("CMD_ItemSelect.Image"), System.Drawing.Image)
        Me.CMD_ItemSelect.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ItemSelect.Name = "CMD_ItemSelect"
        Me.CMD_ItemSelect.Size = New System.Drawing.Size(29, 20)
        Me.CMD_ItemSelect.Text = "SEL"
        Me.CMD_ItemSelect.ToolTipText = "SEL...Select a Position-block in a SectionDetail to modify it's rotation."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 23)
        '
        'CMD_ItemRotateZP
        '
        Me.CMD_ItemRotateZP.AutoSize = False
        Me.CMD_ItemRotateZP.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemRotateZP.Image = CType(resources.GetObject("CMD_ItemRotateZP.Image"), System.Drawing.Image)
        Me.CMD_ItemRotateZP.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ItemRotateZP.Name = "CMD_ItemRotateZP"
        Me.CMD_ItemRotateZP.Size = New System.Drawing.Size(24, 22)
        Me.CMD_ItemRotateZP.Text = "Z+"
        Me.CMD_ItemRotateZP.ToolTipText = "Z+... Drehung um den Basispunkt / Z-Achse" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird um einen Schritt entsprechend des rechts angegebenen Winkelschritts " & _
    "weitergedreht."
        '
        'CMD_ItemRotateZM
        '
        Me.CMD_ItemRotateZM.AutoSize = False
        Me.CMD_ItemRotateZM.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemRotateZM.Image = CType(resources.GetObject("CMD_ItemRotateZM.Image"), System.Drawing.Image)
        Me.CMD_ItemRotateZM.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ItemRotateZM.Name = "CMD_ItemRotateZM"
        Me.CMD_ItemRotateZM.Size = New System.Drawing.Size(24, 22)
        Me.CMD_ItemRotateZM.Text = "Z-"
        Me.CMD_ItemRotateZM.ToolTipText = "Z-... Drehung um den Basispunkt / Z-Achse" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird um einen Schritt entsprechend des rechts angegebenen Winkelschritts " & _
    "weitergedreht."
        '
        'CMD_ItemRotateXP
        '
        Me.CMD_ItemRotateXP.AutoSize = False
        Me.CMD_ItemRotateXP.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemRotateXP.Image = CType(resources.GetObject("CMD_ItemRotateXP.Image"), System.Drawing.Image)
        Me.CMD_ItemRotateXP.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ItemRotateXP.Name = "CMD_ItemRotateXP"
        Me.CMD_ItemRotateXP.Size = New System.Drawing.Size(24, 22)
        Me.CMD_ItemRotateXP.Text = "X+"
        Me.CMD_ItemRotateXP.ToolTipText = "X+... Drehung um den Basispunkt / X-Achse" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird um einen Schritt entsprechend des rechts angegebenen Winkelschritts " & _
    "weitergedreht."
        '
        'CMD_ItemRotateXM
        '
        Me.CMD_ItemRotateXM.AutoSize = False
        Me.CMD_ItemRotateXM.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.CMD_ItemRotateXM.Image = CType(resources.GetObject("CMD_ItemRotateXM.Image"), System.Drawing.Image)
        Me.CMD_ItemRotateXM.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.CMD_ItemRotateXM.Name = "CMD_ItemRotateXM"
        Me.CMD_ItemRotateXM.Size = New System.Drawing.Size(24, 22)
        Me.CMD_ItemRotateXM.Text = "X-"
        Me.CMD_ItemRotateXM.ToolTipText = "X-... Drehung um den Basispunkt / X-Achse" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird um einen Schritt entsprechend des rechts angegebenen Winkelschritts " & _
    "weitergedreht."
        '
        'TXT_DeltaAngle
        '
        Me.TXT_DeltaAngle.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.TXT_DeltaAngle.AutoSize = False
        Me.TXT_DeltaAngle.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_DeltaAngle.Name = "TXT_DeltaAngle"
        Me.TXT_DeltaAngle.Size = New System.Drawing.Size(30, 23)
        Me.TXT_DeltaAngle.Text = "0.2"
        Me.TXT_DeltaAngle.TextBoxTextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.TXT_DeltaAngle.ToolTipText = "Delta-Angle to rotate object by-click"
        '
        'TSTRIP_SectionPosition
        '
        Me.TSTRIP_SectionPosition.AllowMerge = False
        Me.TSTRIP_SectionPosition.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TSTRIP_SectionPosition.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSTRIP_SP_Insert, Me.TSTRIP_SP_Copy, Me.TSTRIP_SP_Alignment, Me.TSTRIP_SP_RenumberStationID})
        Me.TSTRIP_SectionPosition.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.TSTRIP_SectionPosition.Location = New System.Drawing.Point(0, 18)
        Me.TSTRIP_SectionPosition.Name = "TSTRIP_SectionPosition"
        Me.TSTRIP_SectionPosition.Size = New System.Drawing.Size(287, 46)
        Me.TSTRIP_SectionPosition.TabIndex = 4
        '
        'TSTRIP_SP_Insert
        '
        Me.TSTRIP_SP_Insert.Image = CType(resources.GetObject("TSTRIP_SP_Insert.Image"), System.Drawing.Image)
        Me.TSTRIP_SP_Insert.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SP_Insert.Name = "TSTRIP_SP_Insert"
        Me.TSTRIP_SP_Insert.Size = New System.Drawing.Size(56, 20)
        Me.TSTRIP_SP_Insert.Text = "Insert"
        Me.TSTRIP_SP_Insert.ToolTipText = resources.GetString("TSTRIP_SP_Insert.ToolTipText")
        '
        'TSTRIP_SP_Copy
        '
        Me.TSTRIP_SP_Copy.Image = CType(resources.GetObject("TSTRIP_SP_Copy.Image"), System.Drawing.Image)
        Me.TSTRIP_SP_Copy.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SP_Copy.Name = "TSTRIP_SP_Copy"
        Me.TSTRIP_SP_Copy.Size = New System.Drawing.Size(55, 20)
        Me.TSTRIP_SP_Copy.Text = "Copy"
        Me.TSTRIP_SP_Copy.ToolTipText = "Copy an existing Position block including it's contents."
        '
        'TSTRIP_SP_Alignment
        '
        Me.TSTRIP_SP_Alignment.Image = CType(resources.GetObject("TSTRIP_SP_Alignment.Image"), System.Drawing.Image)
        Me.TSTRIP_SP_Alignment.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SP_Alignment.Name = "TSTRIP_SP_Alignment"
        Me.TSTRIP_SP_Alignment.Size = New System.Drawing.Size(116, 20)
        Me.TSTRIP_SP_Alignment.Text = "along Alignment"
        '
        'TSTRIP_SP_RenumberStationID
        '
        Me.TSTRIP_SP_RenumberStationID.Image = CType(resources.GetObject("TSTRIP_SP_RenumberStationID.Image"), System.Drawing.Image)
        Me.TSTRIP_SP_RenumberStationID.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SP_RenumberStationID.Name = "TSTRIP_SP_RenumberStationID"
        Me.TSTRIP_SP_RenumberStationID.Size = New System.Drawing.Size(82, 20)
        Me.TSTRIP_SP_RenumberStationID.Text = "Renumber"
        Me.TSTRIP_SP_RenumberStationID.ToolTipText = "Start this function to renumber Station-ID for Position blocks." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The objects can be selected ma" & _
    "nually or the calculation can be" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "done along an alignment (curve like object)."
        '
        'Label46
        '
        Me.Label46.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label46.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label46.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label46.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label46.Location = New System.Drawing.Point(0, 0)
        Me.Label46.Margin = New System.Windows.Forms.Padding(0)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(287, 18)
        Me.Label46.TabIndex = 3
        Me.Label46.Text = "Section Position"
        '
        'PAN_Dist1
        '
        Me.PAN_Dist1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_Dist1.Location = New System.Drawing.Point(0, 42)
        Me.PAN_Dist1.Name = "PAN_Dist1"
        Me.PAN_Dist1.Size = New System.Drawing.Size(289, 4)
        Me.PAN_Dist1.TabIndex = 14
        '
        'PAN_SectionDetailBorder
        '
        Me.PAN_SectionDetailBorder.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PAN_SectionDetailBorder.Controls.Add(Me.TSTRIP_SectionDetailBorder)
        Me.PAN_SectionDetailBorder.Controls.Add(Me.Label2)
        Me.PAN_SectionDetailBorder.Dock = System.Windows.Forms.DockStyle.Top
        Me.PAN_SectionDetailBorder.Location = New System.Drawing.Point(0, 0)
        Me.PAN_SectionDetailBorder.Name = "PAN_SectionDetailBorder"
        Me.PAN_SectionDetailBorder.Size = New System.Drawing.Size(289, 42)
        Me.PAN_SectionDetailBorder.TabIndex = 9
        '
        'TSTRIP_SectionDetailBorder
        '
        Me.TSTRIP_SectionDetailBorder.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.TSTRIP_SectionDetailBorder.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSTRIP_SDB_Insert, Me.TSTRIP_SDB_Copy, Me.TSTRIP_SDB_CreateNewFromPosition})
        Me.TSTRIP_SectionDetailBorder.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.TSTRIP_SectionDetailBorder.Location = New System.Drawing.Point(0, 18)
        Me.TSTRIP_SectionDetailBorder.Name = "TSTRIP_SectionDetailBorder"
        Me.TSTRIP_SectionDetailBorder.Size = New System.Drawing.Size(287, 23)
        Me.TSTRIP_SectionDetailBorder.TabIndex = 3
        '
        'TSTRIP_SDB_Insert
        '
        Me.TSTRIP_SDB_Insert.Image = CType(resources.GetObject("TSTRIP_SDB_Insert.Image"), System.Drawing.Image)
        Me.TSTRIP_SDB_Insert.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDB_Insert.Name = "TSTRIP_SDB_Insert"
        Me.TSTRIP_SDB_Insert.Size = New System.Drawing.Size(56, 20)
        Me.TSTRIP_SDB_Insert.Text = "Insert"
        Me.TSTRIP_SDB_Insert.ToolTipText = "Insert a Section-Detail-Border block." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Blockname and -layer are d" & _
    "efined in the application settings." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Blockname has to be in the drawing or shoul" & _
    "d be found as DWG-file in the support-path of AutoCAD."
        '
        'TSTRIP_SDB_Copy
        '
        Me.TSTRIP_SDB_Copy.Image = CType(resources.GetObject("TSTRIP_SDB_Copy.Image"), System.Drawing.Image)
        Me.TSTRIP_SDB_Copy.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDB_Copy.Name = "TSTRIP_SDB_Copy"
        Me.TSTRIP_SDB_Copy.Size = New System.Drawing.Size(55, 20)
        Me.TSTRIP_SDB_Copy.Text = "Copy"
        Me.TSTRIP_SDB_Copy.ToolTipText = "Copy an existing Section-Detail-Border block including it's contents." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "The new object will get a new " & _
    "SectionID."
        '
        'TSTRIP_SDB_CreateNewFromPosition
        '
        Me.TSTRIP_SDB_CreateNewFromPosition.Image = CType(resources.GetObject("TSTRIP_SDB_CreateNewFromPosition.Image"), System.Drawing.Image)
        Me.TSTRIP_SDB_CreateNewFromPosition.ImageTransparentColor = System.Drawing.Color.White
        Me.TSTRIP_SDB_CreateNewFromPosition.Name = "TSTRIP_SDB_CreateNewFromPosition"
        Me.TSTRIP_SDB_CreateNewFromPosition.Size = New System.Drawing.Size(134, 20)
        Me.TSTRIP_SDB_CreateNewFromPosition.Text = "create from Position"
        Me.TSTRIP_SDB_CreateNewFromPosition.ToolTipText = resources.GetString("TSTRIP_SDB_CreateNewFromPosition.ToolTipText")
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.InactiveBorder
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(287, 18)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Section Detail Border"
        '
        'UC_SectionDetailEntityControl
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.L_Dummy)
        Me.Name = "UC_SectionDetailEntityControl"
        Me.Size = New System.Drawing.Size(289, 603)
        Me.Panel1.ResumeLayout(False)
        Me.PAN_SectionDisplayResults.ResumeLayout(False)
        Me.PAN_SectionDisplayResults.PerformLayout()
        Me.TSTRIP_SectionDisplayResults.ResumeLayout(False)
        Me.TSTRIP_SectionDisplayResults.PerformLayout()
        Me.PAN_SectionPosition.ResumeLayout(False)
        Me.PAN_SectionPosition.PerformLayout()
        Me.PAN_AnkerRotateImage.ResumeLayout(False)
        CType(Me.IMG_AnkerRotateImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TSTRIP_SectionPositionEdit.ResumeLayout(False)
        Me.TSTRIP_SectionPositionEdit.PerformLayout()
        Me.TSTRIP_SectionPosition.ResumeLayout(False)
        Me.TSTRIP_SectionPosition.PerformLayout()
        Me.PAN_SectionDetailBorder.ResumeLayout(False)
        Me.PAN_SectionDetailBorder.PerformLayout()
        Me.TSTRIP_SectionDetailBorder.ResumeLayout(False)
        Me.TSTRIP_SectionDetailBorder.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_Dummy As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents IMG_AnkerRotateImage As System.Windows.Forms.PictureBox
    Friend WithEvents TTMain As System.Windows.Forms.ToolTip
    Friend WithEvents TSTRIP_SectionPositionEdit As System.Windows.Forms.ToolStrip
    Friend WithEvents CMD_ItemSelect As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CMD_ItemRotateZP As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_ItemRotateXM As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_ItemRotateZM As System.Windows.Forms.ToolStripButton
    Friend WithEvents CMD_ItemRotateXP As System.Windows.Forms.ToolStripButton
    Friend WithEvents TXT_DeltaAngle As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents PAN_SectionDetailBorder As System.Windows.Forms.Panel
    Friend WithEvents TSTRIP_SectionDetailBorder As System.Windows.Forms.ToolStrip
    Friend WithEvents TSTRIP_SDB_Insert As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSTRIP_SDB_Copy As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PAN_SectionPosition As System.Windows.Forms.Panel
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents TSTRIP_SectionPosition As System.Windows.Forms.ToolStrip
    Friend WithEvents TSTRIP_SP_Insert As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSTRIP_SP_Copy As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSTRIP_SP_Alignment As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSTRIP_SP_RenumberStationID As System.Windows.Forms.ToolStripButton
    Friend WithEvents PAN_SectionDisplayResults As System.Windows.Forms.Panel
    Friend WithEvents TSTRIP_SectionDisplayResults As System.Windows.Forms.ToolStrip
    Friend WithEvents TSTRIP_SDR_UpdateDisplay As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSTRIP_SDR_3DIntersectionsCreate As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSTRIP_SDR_3DIntersectionsDelete As System.Windows.Forms.ToolStripButton
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents TSTRIP_SDB_CreateNewFromPosition As System.Windows.Forms.ToolStripButton
    Friend WithEvents PAN_Dist1 As System.Windows.Forms.Panel
    Friend WithEvents PAN_AnkerRotateImage As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSTRIP_SDR_ExportCoords As System.Windows.Forms.ToolStripButton

End Class
