<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ucMain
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
        Me.cmdRead = New System.Windows.Forms.Button()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.tpwiringList = New System.Windows.Forms.TabPage()
        Me.dv_wireList = New TORTERIO.DataVisualizer()
        Me.tpPartList = New System.Windows.Forms.TabPage()
        Me.cmd_FillPartsListFromSelection = New System.Windows.Forms.Button()
        Me.dv_Parts = New TORTERIO.DataVisualizer()
        Me.navMain = New System.Windows.Forms.BindingNavigator(Me.components)
        Me.tpCPList = New System.Windows.Forms.TabPage()
        Me.dg_CPs = New System.Windows.Forms.DataGridView()
        Me.colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRemID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tpKlemmListe = New System.Windows.Forms.TabPage()
        Me.dgTermList = New System.Windows.Forms.DataGridView()
        Me.colRemIDLeft = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIDLeft = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colelemName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBridgeSymb = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBlockname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIDRight = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRemoteRight = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCabinname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tbCFG = New System.Windows.Forms.TabPage()
        Me.txt_Transparency = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tpCableList = New System.Windows.Forms.TabPage()
        Me.dgv_Cables = New TORTERIO.DataVisualizer()
        Me.navCables = New System.Windows.Forms.BindingNavigator(Me.components)
        Me.chk_GenerateImg = New System.Windows.Forms.CheckBox()
        Me.chk_GenPhysics = New System.Windows.Forms.CheckBox()
        Me.cmd_ConvLine2Poly = New System.Windows.Forms.Button()
        Me.cmd_CleanDWg = New System.Windows.Forms.Button()
        Me.tabMain.SuspendLayout()
        Me.tpwiringList.SuspendLayout()
        Me.tpPartList.SuspendLayout()
        Me.dv_Parts.SuspendLayout()
        CType(Me.navMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpCPList.SuspendLayout()
        CType(Me.dg_CPs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpKlemmListe.SuspendLayout()
        CType(Me.dgTermList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbCFG.SuspendLayout()
        Me.tpCableList.SuspendLayout()
        Me.dgv_Cables.SuspendLayout()
        CType(Me.navCables, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdRead
        '
        Me.cmdRead.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRead.Location = New System.Drawing.Point(731, 3)
        Me.cmdRead.Name = "cmdRead"
        Me.cmdRead.Size = New System.Drawing.Size(75, 23)
        Me.cmdRead.TabIndex = 1
        Me.cmdRead.Text = "Read"
        Me.cmdRead.UseVisualStyleBackColor = True
        '
        'tabMain
        '
        Me.tabMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMain.Controls.Add(Me.tpwiringList)
        Me.tabMain.Controls.Add(Me.tpCableList)
        Me.tabMain.Controls.Add(Me.tpPartList)
        Me.tabMain.Controls.Add(Me.tpCPList)
        Me.tabMain.Controls.Add(Me.tpKlemmListe)
        Me.tabMain.Controls.Add(Me.tbCFG)
        Me.tabMain.Location = New System.Drawing.Point(3, 32)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(806, 1029)
        Me.tabMain.TabIndex = 2
        '
        'tpwiringList
        '
        Me.tpwiringList.Controls.Add(Me.dv_wireList)
        Me.tpwiringList.Location = New System.Drawing.Point(4, 22)
        Me.tpwiringList.Name = "tpwiringList"
        Me.tpwiringList.Padding = New System.Windows.Forms.Padding(3)
        Me.tpwiringList.Size = New System.Drawing.Size(798, 1003)
        Me.tpwiringList.TabIndex = 0
        Me.tpwiringList.Text = "Wiring List"
        Me.tpwiringList.UseVisualStyleBackColor = True
        '
        'dv_wireList
        '
        Me.dv_wireList.DataSource = Nothing
        Me.dv_wireList.DefaultCategoryName = "Themenfelder"
        Me.dv_wireList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dv_wireList.IsReadOnly = True
        Me.dv_wireList.Location = New System.Drawing.Point(3, 3)
        Me.dv_wireList.Margin = New System.Windows.Forms.Padding(4)
        Me.dv_wireList.Name = "dv_wireList"
        Me.dv_wireList.NewColumnVisibility = False
        Me.dv_wireList.ShowEmptyColumns = True
        Me.dv_wireList.Size = New System.Drawing.Size(792, 997)
        Me.dv_wireList.TabIndex = 2
        '
        'tpPartList
        '
        Me.tpPartList.Controls.Add(Me.cmd_FillPartsListFromSelection)
        Me.tpPartList.Controls.Add(Me.dv_Parts)
        Me.tpPartList.Location = New System.Drawing.Point(4, 22)
        Me.tpPartList.Name = "tpPartList"
        Me.tpPartList.Size = New System.Drawing.Size(798, 1003)
        Me.tpPartList.TabIndex = 4
        Me.tpPartList.Text = "Parts List"
        Me.tpPartList.UseVisualStyleBackColor = True
        '
        'cmd_FillPartsListFromSelection
        '
        Me.cmd_FillPartsListFromSelection.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmd_FillPartsListFromSelection.Location = New System.Drawing.Point(621, 2)
        Me.cmd_FillPartsListFromSelection.Margin = New System.Windows.Forms.Padding(2)
        Me.cmd_FillPartsListFromSelection.Name = "cmd_FillPartsListFromSelection"
        Me.cmd_FillPartsListFromSelection.Size = New System.Drawing.Size(177, 19)
        Me.cmd_FillPartsListFromSelection.TabIndex = 4
        Me.cmd_FillPartsListFromSelection.Text = "From Selection"
        Me.cmd_FillPartsListFromSelection.UseVisualStyleBackColor = True
        '
        'dv_Parts
        '
        Me.dv_Parts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dv_Parts.Controls.Add(Me.navMain)
        Me.dv_Parts.DataSource = Nothing
        Me.dv_Parts.DefaultCategoryName = "Themenfelder"
        Me.dv_Parts.IsReadOnly = True
        Me.dv_Parts.Location = New System.Drawing.Point(0, 41)
        Me.dv_Parts.Margin = New System.Windows.Forms.Padding(4)
        Me.dv_Parts.Name = "dv_Parts"
        Me.dv_Parts.NewColumnVisibility = False
        Me.dv_Parts.ShowEmptyColumns = True
        Me.dv_Parts.Size = New System.Drawing.Size(798, 964)
        Me.dv_Parts.TabIndex = 3
        '
        'navMain
        '
        Me.navMain.AddNewItem = Nothing
        Me.navMain.CountItem = Nothing
        Me.navMain.DeleteItem = Nothing
        Me.navMain.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.navMain.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.navMain.Location = New System.Drawing.Point(0, 939)
        Me.navMain.MoveFirstItem = Nothing
        Me.navMain.MoveLastItem = Nothing
        Me.navMain.MoveNextItem = Nothing
        Me.navMain.MovePreviousItem = Nothing
        Me.navMain.Name = "navMain"
        Me.navMain.PositionItem = Nothing
        Me.navMain.Size = New System.Drawing.Size(798, 25)
        Me.navMain.TabIndex = 21
        Me.navMain.Text = "BindingNavigator1"
        '
        'tpCPList
        '
        Me.tpCPList.Controls.Add(Me.dg_CPs)
        Me.tpCPList.Location = New System.Drawing.Point(4, 22)
        Me.tpCPList.Name = "tpCPList"
        Me.tpCPList.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCPList.Size = New System.Drawing.Size(798, 1003)
        Me.tpCPList.TabIndex = 1
        Me.tpCPList.Text = "CP List"
        Me.tpCPList.UseVisualStyleBackColor = True
        '
        'dg_CPs
        '
        Me.dg_CPs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dg_CPs.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dg_CPs.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colID, Me.colRemID})
        Me.dg_CPs.Location = New System.Drawing.Point(6, 6)
        Me.dg_CPs.Name = "dg_CPs"
        Me.dg_CPs.Size = New System.Drawing.Size(527, 992)
        Me.dg_CPs.TabIndex = 2
        '
        'colID
        '
        Me.colID.DataPropertyName = "ID"
        Me.colID.HeaderText = "ID"
        Me.colID.Name = "colID"
        '
        'colRemID
        '
        Me.colRemID.DataPropertyName = "RemoteID"
        Me.colRemID.HeaderText = "Remote ID"
        Me.colRemID.Name = "colRemID"
        '
        'tpKlemmListe
        '
        Me.tpKlemmListe.Controls.Add(Me.dgTermList)
        Me.tpKlemmListe.Location = New System.Drawing.Point(4, 22)
        Me.tpKlemmListe.Margin = New System.Windows.Forms.Padding(2)
        Me.tpKlemmListe.Name = "tpKlemmListe"
        Me.tpKlemmListe.Padding = New System.Windows.Forms.Padding(2)
        Me.tpKlemmListe.Size = New System.Drawing.Size(798, 1003)
        Me.tpKlemmListe.TabIndex = 2
        Me.tpKlemmListe.Text = "Term List"
        Me.tpKlemmListe.UseVisualStyleBackColor = True
        '
        'dgTermList
        '
        Me.dgTermList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgTermList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgTermList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colRemIDLeft, Me.colIDLeft, Me.colelemName, Me.colBridgeSymb, Me.colBlockname, Me.colIDRight, Me.colRemoteRight, Me.colCabinname})
        Me.dgTermList.Location = New System.Drawing.Point(7, 7)
        Me.dgTermList.Name = "dgTermList"
        Me.dgTermList.Size = New System.Drawing.Size(527, 992)
        Me.dgTermList.TabIndex = 3
        '
        'colRemIDLeft
        '
        Me.colRemIDLeft.DataPropertyName = "RemoteIDLeft"
        Me.colRemIDLeft.HeaderText = "Von Klemme"
        Me.colRemIDLeft.Name = "colRemIDLeft"
        '
        'colIDLeft
        '
        Me.colIDLeft.DataPropertyName = "NameLeft"
        Me.colIDLeft.HeaderText = "Number"
        Me.colIDLeft.Name = "colIDLeft"
        '
        'colelemName
        '
        Me.colelemName.DataPropertyName = "Name"
        Me.colelemName.HeaderText = "Elem Name"
        Me.colelemName.Name = "colelemName"
        '
        'colBridgeSymb
        '
        Me.colBridgeSymb.DataPropertyName = "BridgeSymb"
        Me.colBridgeSymb.HeaderText = "Bridge"
        Me.colBridgeSymb.Name = "colBridgeSymb"
        '
        'colBlockname
        '
        Me.colBlockname.DataPropertyName = "Blockname"
        Me.colBlockname.HeaderText = "Blockname"
        Me.colBlockname.Name = "colBlockname"
        '
        'colIDRight
        '
        Me.colIDRight.DataPropertyName = "NameRight"
        Me.colIDRight.HeaderText = "Number"
        Me.colIDRight.Name = "colIDRight"
        '
        'colRemoteRight
        '
        Me.colRemoteRight.DataPropertyName = "RemoteIDRight"
        Me.colRemoteRight.HeaderText = "Zu Klemme"
        Me.colRemoteRight.Name = "colRemoteRight"
        '
        'colCabinname
        '
        Me.colCabinname.DataPropertyName = "Cabinname"
        Me.colCabinname.HeaderText = "Cabin Name"
        Me.colCabinname.Name = "colCabinname"
        '
        'tbCFG
        '
        Me.tbCFG.Controls.Add(Me.cmd_CleanDWg)
        Me.tbCFG.Controls.Add(Me.cmd_ConvLine2Poly)
        Me.tbCFG.Controls.Add(Me.txt_Transparency)
        Me.tbCFG.Controls.Add(Me.Label1)
        Me.tbCFG.Location = New System.Drawing.Point(4, 22)
        Me.tbCFG.Margin = New System.Windows.Forms.Padding(2)
        Me.tbCFG.Name = "tbCFG"
        Me.tbCFG.Padding = New System.Windows.Forms.Padding(2)
        Me.tbCFG.Size = New System.Drawing.Size(798, 1003)
        Me.tbCFG.TabIndex = 3
        Me.tbCFG.Text = "Config"
        Me.tbCFG.UseVisualStyleBackColor = True
        '
        'txt_Transparency
        '
        Me.txt_Transparency.Location = New System.Drawing.Point(76, 16)
        Me.txt_Transparency.Margin = New System.Windows.Forms.Padding(2)
        Me.txt_Transparency.Name = "txt_Transparency"
        Me.txt_Transparency.Size = New System.Drawing.Size(76, 20)
        Me.txt_Transparency.TabIndex = 1
        Me.txt_Transparency.Text = "90"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(4, 16)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Transparenz"
        '
        'tpCableList
        '
        Me.tpCableList.Controls.Add(Me.dgv_Cables)
        Me.tpCableList.Location = New System.Drawing.Point(4, 22)
        Me.tpCableList.Name = "tpCableList"
        Me.tpCableList.Padding = New System.Windows.Forms.Padding(3)
        Me.tpCableList.Size = New System.Drawing.Size(798, 1003)
        Me.tpCableList.TabIndex = 5
        Me.tpCableList.Text = "Cables"
        Me.tpCableList.UseVisualStyleBackColor = True
        '
        'dgv_Cables
        '
        Me.dgv_Cables.Controls.Add(Me.navCables)
        Me.dgv_Cables.DataSource = Nothing
        Me.dgv_Cables.DefaultCategoryName = "Themenfelder"
        Me.dgv_Cables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_Cables.IsReadOnly = True
        Me.dgv_Cables.Location = New System.Drawing.Point(3, 3)
        Me.dgv_Cables.Margin = New System.Windows.Forms.Padding(4)
        Me.dgv_Cables.Name = "dgv_Cables"
        Me.dgv_Cables.NewColumnVisibility = False
        Me.dgv_Cables.ShowEmptyColumns = True
        Me.dgv_Cables.Size = New System.Drawing.Size(792, 997)
        Me.dgv_Cables.TabIndex = 3
        '
        'navCables
        '
        Me.navCables.AddNewItem = Nothing
        Me.navCables.CountItem = Nothing
        Me.navCables.DeleteItem = Nothing
        Me.navCables.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.navCables.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.navCables.Location = New System.Drawing.Point(0, 972)
        Me.navCables.MoveFirstItem = Nothing
        Me.navCables.MoveLastItem = Nothing
        Me.navCables.MoveNextItem = Nothing
        Me.navCables.MovePreviousItem = Nothing
        Me.navCables.Name = "navCables"
        Me.navCables.PositionItem = Nothing
        Me.navCables.Size = New System.Drawing.Size(792, 25)
        Me.navCables.TabIndex = 21
        Me.navCables.Text = "BindingNavigator1"
        '
        'chk_GenerateImg
        '
        Me.chk_GenerateImg.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chk_GenerateImg.AutoSize = True
        Me.chk_GenerateImg.Location = New System.Drawing.Point(618, 7)
        Me.chk_GenerateImg.Name = "chk_GenerateImg"
        Me.chk_GenerateImg.Size = New System.Drawing.Size(107, 17)
        Me.chk_GenerateImg.TabIndex = 4
        Me.chk_GenerateImg.Text = "Generate Images"
        Me.chk_GenerateImg.UseVisualStyleBackColor = True
        '
        'chk_GenPhysics
        '
        Me.chk_GenPhysics.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chk_GenPhysics.AutoSize = True
        Me.chk_GenPhysics.Location = New System.Drawing.Point(505, 7)
        Me.chk_GenPhysics.Name = "chk_GenPhysics"
        Me.chk_GenPhysics.Size = New System.Drawing.Size(109, 17)
        Me.chk_GenPhysics.TabIndex = 5
        Me.chk_GenPhysics.Text = "Generate Physics"
        Me.chk_GenPhysics.UseVisualStyleBackColor = True
        '
        'cmd_ConvLine2Poly
        '
        Me.cmd_ConvLine2Poly.Location = New System.Drawing.Point(6, 45)
        Me.cmd_ConvLine2Poly.Name = "cmd_ConvLine2Poly"
        Me.cmd_ConvLine2Poly.Size = New System.Drawing.Size(146, 23)
        Me.cmd_ConvLine2Poly.TabIndex = 2
        Me.cmd_ConvLine2Poly.Text = "Conv. Line to Poly"
        Me.cmd_ConvLine2Poly.UseVisualStyleBackColor = True
        '
        'cmd_CleanDWg
        '
        Me.cmd_CleanDWg.Location = New System.Drawing.Point(7, 74)
        Me.cmd_CleanDWg.Name = "cmd_CleanDWg"
        Me.cmd_CleanDWg.Size = New System.Drawing.Size(146, 23)
        Me.cmd_CleanDWg.TabIndex = 3
        Me.cmd_CleanDWg.Text = "clean DWG"
        Me.cmd_CleanDWg.UseVisualStyleBackColor = True
        '
        'ucMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chk_GenPhysics)
        Me.Controls.Add(Me.chk_GenerateImg)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.cmdRead)
        Me.Name = "ucMain"
        Me.Size = New System.Drawing.Size(809, 1062)
        Me.tabMain.ResumeLayout(False)
        Me.tpwiringList.ResumeLayout(False)
        Me.tpPartList.ResumeLayout(False)
        Me.dv_Parts.ResumeLayout(False)
        Me.dv_Parts.PerformLayout()
        CType(Me.navMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpCPList.ResumeLayout(False)
        CType(Me.dg_CPs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpKlemmListe.ResumeLayout(False)
        CType(Me.dgTermList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbCFG.ResumeLayout(False)
        Me.tbCFG.PerformLayout()
        Me.tpCableList.ResumeLayout(False)
        Me.dgv_Cables.ResumeLayout(False)
        Me.dgv_Cables.PerformLayout()
        CType(Me.navCables, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdRead As System.Windows.Forms.Button
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tpwiringList As System.Windows.Forms.TabPage
    Friend WithEvents tpCPList As System.Windows.Forms.TabPage
    Friend WithEvents dg_CPs As System.Windows.Forms.DataGridView
    Friend WithEvents colID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRemID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tpKlemmListe As System.Windows.Forms.TabPage
    Friend WithEvents dgTermList As System.Windows.Forms.DataGridView
    Friend WithEvents colRemIDLeft As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIDLeft As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colelemName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBridgeSymb As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBlockname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIDRight As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRemoteRight As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCabinname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dv_wireList As TORTERIO.DataVisualizer
    Friend WithEvents tbCFG As System.Windows.Forms.TabPage
    Friend WithEvents txt_Transparency As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tpPartList As System.Windows.Forms.TabPage
    Friend WithEvents dv_Parts As TORTERIO.DataVisualizer
    Friend WithEvents navMain As System.Windows.Forms.BindingNavigator
    Friend WithEvents chk_GenerateImg As System.Windows.Forms.CheckBox
    Friend WithEvents cmd_FillPartsListFromSelection As System.Windows.Forms.Button
    Friend WithEvents chk_GenPhysics As System.Windows.Forms.CheckBox
    Friend WithEvents tpCableList As System.Windows.Forms.TabPage
    Friend WithEvents dgv_Cables As TORTERIO.DataVisualizer
    Friend WithEvents navCables As System.Windows.Forms.BindingNavigator
    Friend WithEvents cmd_ConvLine2Poly As System.Windows.Forms.Button
    Friend WithEvents cmd_CleanDWg As System.Windows.Forms.Button
End Class
