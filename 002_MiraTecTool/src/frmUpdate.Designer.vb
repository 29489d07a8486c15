<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblLink As System.Windows.Forms.LinkLabel
    Friend WithEvents txtMessage As System.Windows.Forms.RichTextBox
    Friend WithEvents TB As Infragistics.Win.UltraWinToolbars.UltraToolbarsManager
    Friend WithEvents frmUpdate_Fill_Panel As System.Windows.Forms.Panel
    Friend WithEvents _frmUpdate_Toolbars_Dock_Area_Left As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _frmUpdate_Toolbars_Dock_Area_Right As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _frmUpdate_Toolbars_Dock_Area_Top As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _frmUpdate_Toolbars_Dock_Area_Bottom As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUpdate))
        Dim UltraToolbar1 As Infragistics.Win.UltraWinToolbars.UltraToolbar = New Infragistics.Win.UltraWinToolbars.UltraToolbar("UltraToolbar1")
        Dim kHelp As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kHelp")
        Dim kDownload As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kDownload")
        Dim kClose As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kClose")
        Dim klblLinkContainer As Infragistics.Win.UltraWinToolbars.ControlContainerTool = New Infragistics.Win.UltraWinToolbars.ControlContainerTool("klblLinkContainer")
        Dim kHelp1 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kHelp")
        Dim kClose1 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kClose")
        Dim kDownload1 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("kDownload")
        Dim klblLinkContainer1 As Infragistics.Win.UltraWinToolbars.ControlContainerTool = New Infragistics.Win.UltraWinToolbars.ControlContainerTool("klblLinkContainer")
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Me.lblLink = New System.Windows.Forms.LinkLabel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtMessage = New System.Windows.Forms.RichTextBox()
        Me.frmUpdate_Fill_Panel = New System.Windows.Forms.Panel()
        Me._frmUpdate_Toolbars_Dock_Area_Left = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me.TB = New Infragistics.Win.UltraWinToolbars.UltraToolbarsManager(Me.components)
        Me._frmUpdate_Toolbars_Dock_Area_Right = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me._frmUpdate_Toolbars_Dock_Area_Top = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me._frmUpdate_Toolbars_Dock_Area_Bottom = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me.frmUpdate_Fill_Panel.SuspendLayout()
        CType(Me.TB, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblLink
        '
        Me.lblLink.BackColor = System.Drawing.Color.Transparent
        Me.lblLink.LinkBehavior = System.Windows.Forms.LinkBehavior.AlwaysUnderline
        Me.lblLink.Location = New System.Drawing.Point(164, 228)
        Me.lblLink.Name = "lblLink"
        Me.lblLink.Size = New System.Drawing.Size(392, 18)
        Me.lblLink.TabIndex = 2
        Me.lblLink.TabStop = True
        Me.lblLink.Tag = "http://www.vendor.example"
        Me.lblLink.Text = "Click Here to read the log file of this release"
        Me.lblLink.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Yellow
        Me.Label1.Image = CType(resources.GetObject("Label1.Image"), System.Drawing.Image)
        Me.Label1.Location = New System.Drawing.Point(-4, -4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(152, 254)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Update Available!"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtMessage
        '
        Me.txtMessage.Location = New System.Drawing.Point(148, 1)
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.Size = New System.Drawing.Size(416, 247)
        Me.txtMessage.TabIndex = 5
        Me.txtMessage.Text = ""
        '
        'frmUpdate_Fill_Panel
        '
        Me.frmUpdate_Fill_Panel.BackColor = System.Drawing.SystemColors.ControlLight
        Me.frmUpdate_Fill_Panel.Controls.Add(Me.txtMessage)
        Me.frmUpdate_Fill_Panel.Controls.Add(Me.Label1)
        Me.frmUpdate_Fill_Panel.Controls.Add(Me.lblLink)
        Me.frmUpdate_Fill_Panel.Cursor = System.Windows.Forms.Cursors.Default
        Me.frmUpdate_Fill_Panel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.frmUpdate_Fill_Panel.Location = New System.Drawing.Point(0, 0)
        Me.frmUpdate_Fill_Panel.Name = "frmUpdate_Fill_Panel"
        Me.frmUpdate_Fill_Panel.Size = New System.Drawing.Size(568, 252)
        Me.frmUpdate_Fill_Panel.TabIndex = 0
        '
        '_frmUpdate_Toolbars_Dock_Area_Left
        '
        Me._frmUpdate_Toolbars_Dock_Area_Left.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._frmUpdate_Toolbars_Dock_Area_Left.BackColor = System.Drawing.Color.FromArgb(CType(CType(191, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(255, Byte), Integer))
        Me._frmUpdate_Toolbars_Dock_Area_Left.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Left
        Me._frmUpdate_Toolbars_Dock_Area_Left.ForeColor = System.Drawing.SystemColors.ControlText
        Me._frmUpdate_Toolbars_Dock_Area_Left.Location = New System.Drawing.Point(0, 0)
        Me._frmUpdate_Toolbars_Dock_Area_Left.Name = "_frmUpdate_Toolbars_Dock_Area_Left"
        Me._frmUpdate_Toolbars_Dock_Area_Left.Size = New System.Drawing.Size(0, 252)
        Me._frmUpdate_Toolbars_Dock_Area_Left.ToolbarsManager = Me.TB
        '
        'TB
        '
        Me.TB.DesignerFlags = 0
        Me.TB.DockWithinContainer = Me
        Me.TB.DockWithinContainerBaseType = GetType(System.Windows.Forms.Form)
        Me.TB.ImageSizeSmall = New System.Drawing.Size(24, 24)
        Me.TB.LockToolbars = True
        Me.TB.MdiMergeable = False
        Me.TB.RightAlignedMenus = Infragistics.Win.DefaultableBoolean.[True]
        Me.TB.ShowFullMenusDelay = 500
        Me.TB.Style = Infragistics.Win.UltraWinToolbars.ToolbarStyle.Office2007
        UltraToolbar1.DockedColumn = 0
        UltraToolbar1.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Bottom
        UltraToolbar1.DockedRow = 0
        UltraToolbar1.FloatingSize = New System.Drawing.Size(948, 32)
        kHelp.InstanceProps.IsFirstInGroup = True
        kDownload.InstanceProps.IsFirstInGroup = True
        kClose.InstanceProps.IsFirstInGroup = True
        klblLinkContainer.ControlName = "lblLink"
        UltraToolbar1.NonInheritedTools.AddRange(New Infragistics.Win.UltraWinToolbars.ToolBase() {kHelp, kDownload, kClose, klblLinkContainer})
        UltraToolbar1.Settings.AllowCustomize = Infragistics.Win.DefaultableBoolean.[False]
        UltraToolbar1.Settings.AllowDockBottom = Infragistics.Win.DefaultableBoolean.[True]
        UltraToolbar1.Settings.AllowDockLeft = Infragistics.Win.DefaultableBoolean.[False]
        UltraToolbar1.Settings.AllowDockRight = Infragistics.Win.DefaultableBoolean.[False]
        UltraToolbar1.Settings.AllowDockTop = Infragistics.Win.DefaultableBoolean.[True]
        UltraToolbar1.Settings.AllowFloating = Infragistics.Win.DefaultableBoolean.[False]
        UltraToolbar1.Settings.AllowHiding = Infragistics.Win.DefaultableBoolean.[False]
        UltraToolbar1.Settings.CaptionPlacement = Infragistics.Win.TextPlacement.LeftOfImage
        UltraToolbar1.Settings.FillEntireRow = Infragistics.Win.DefaultableBoolean.[True]
        UltraToolbar1.Text = "TB"
        Me.TB.Toolbars.AddRange(New Infragistics.Win.UltraWinToolbars.UltraToolbar() {UltraToolbar1})
        Me.TB.ToolbarSettings.AllowDockBottom = Infragistics.Win.DefaultableBoolean.[True]
        Me.TB.ToolbarSettings.AllowDockLeft = Infragistics.Win.DefaultableBoolean.[False]
        Me.TB.ToolbarSettings.AllowDockRight = Infragistics.Win.DefaultableBoolean.[False]
        Me.TB.ToolbarSettings.AllowDockTop = Infragistics.Win.DefaultableBoolean.[True]
        Me.TB.ToolbarSettings.ToolDisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyAlways
        kHelp1.SharedPropsInternal.Caption = "Help"
        kHelp1.SharedPropsInternal.Category = "Buttons"
        kHelp1.SharedPropsInternal.Shortcut = System.Windows.Forms.Shortcut.F1
        kHelp1.SharedPropsInternal.ToolTipText = "Click here to know more details about the Auto Update feature."
        kClose1.SharedPropsInternal.Caption = "Close"
        kClose1.SharedPropsInternal.Category = "Buttons"
        kClose1.SharedPropsInternal.ToolTipText = "Closes the screen."
        kDownload1.SharedPropsInternal.Caption = "&Download"
        kDownload1.SharedPropsInternal.Category = "Buttons"
        kDownload1.SharedPropsInternal.ToolTipText = "Download the latest available update(s) from the BRINOMEX Software update server."
        klblLinkContainer1.ControlName = "lblLink"
        Appearance1.BackColor = System.Drawing.Color.Transparent
        Appearance1.BackColor2 = System.Drawing.Color.Transparent
        klblLinkContainer1.SharedPropsInternal.AppearancesSmall.Appearance = Appearance1
        Me.TB.Tools.AddRange(New Infragistics.Win.UltraWinToolbars.ToolBase() {kHelp1, kClose1, kDownload1, klblLinkContainer1})
        '
        '_frmUpdate_Toolbars_Dock_Area_Right
        '
        Me._frmUpdate_Toolbars_Dock_Area_Right.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._frmUpdate_Toolbars_Dock_Area_Right.BackColor = System.Drawing.Color.FromArgb(CType(CType(191, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(255, Byte), Integer))
        Me._frmUpdate_Toolbars_Dock_Area_Right.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Right
        Me._frmUpdate_Toolbars_Dock_Area_Right.ForeColor = System.Drawing.SystemColors.ControlText
        Me._frmUpdate_Toolbars_Dock_Area_Right.Location = New System.Drawing.Point(568, 0)
        Me._frmUpdate_Toolbars_Dock_Area_Right.Name = "_frmUpdate_Toolbars_Dock_Area_Right"
        Me._frmUpdate_Toolbars_Dock_Area_Right.Size = New System.Drawing.Size(0, 252)
        Me._frmUpdate_Toolbars_Dock_Area_Right.ToolbarsManager = Me.TB
        '
        '_frmUpdate_Toolbars_Dock_Area_Top
        '
        Me._frmUpdate_Toolbars_Dock_Area_Top.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._frmUpdate_Toolbars_Dock_Area_Top.BackColor = System.Drawing.Color.FromArgb(CType(CType(191, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(255, Byte), Integer))
        Me._frmUpdate_Toolbars_Dock_Area_Top.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Top
        Me._frmUpdate_Toolbars_Dock_Area_Top.ForeColor = System.Drawing.SystemColors.ControlText
        Me._frmUpdate_Toolbars_Dock_Area_Top.Location = New System.Drawing.Point(0, 0)
        Me._frmUpdate_Toolbars_Dock_Area_Top.Name = "_frmUpdate_Toolbars_Dock_Area_Top"
        Me._frmUpdate_Toolbars_Dock_Area_Top.Size = New System.Drawing.Size(568, 0)
        Me._frmUpdate_Toolbars_Dock_Area_Top.ToolbarsManager = Me.TB
        '
        '_frmUpdate_Toolbars_Dock_Area_Bottom
        '
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(191, Byte), Integer), CType(CType(219, Byte), Integer), CType(CType(255, Byte), Integer))
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Bottom
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.ForeColor = System.Drawing.SystemColors.ControlText
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.Location = New System.Drawing.Point(0, 252)
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.Name = "_frmUpdate_Toolbars_Dock_Area_Bottom"
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.Size = New System.Drawing.Size(568, 52)
        Me._frmUpdate_Toolbars_Dock_Area_Bottom.ToolbarsManager = Me.TB
        '
        'frmUpdate
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(568, 304)
        Me.Controls.Add(Me.frmUpdate_Fill_Panel)
        Me.Controls.Add(Me._frmUpdate_Toolbars_Dock_Area_Left)
        Me.Controls.Add(Me._frmUpdate_Toolbars_Dock_Area_Right)
        Me.Controls.Add(Me._frmUpdate_Toolbars_Dock_Area_Bottom)
        Me.Controls.Add(Me._frmUpdate_Toolbars_Dock_Area_Top)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Automatic Update Message"
        Me.frmUpdate_Fill_Panel.ResumeLayout(False)
        CType(Me.TB, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
