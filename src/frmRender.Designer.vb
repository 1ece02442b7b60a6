Option Explicit On 

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRender
#Region " Windows Form Designer generated code "
    

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents mnuRenderMode As TD.SandBar.MenuBarItem
    Friend WithEvents mnuBSP As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuModel As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuCrap As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuLow As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuSuperLow As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuMedium As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuHigh As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuSuperHigh As TD.SandBar.MenuButtonItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmRender))
        Me.mnuMain = New TD.SandBar.MenuBar
        Me.mnuRenderMode = New TD.SandBar.MenuBarItem
        Me.mnuBSP = New TD.SandBar.MenuButtonItem
        Me.mnuModel = New TD.SandBar.MenuButtonItem
        Me.mnuLOD = New TD.SandBar.MenuButtonItem
        Me.mnuCrap = New TD.SandBar.MenuButtonItem
        Me.mnuSuperLow = New TD.SandBar.MenuButtonItem
        Me.mnuLow = New TD.SandBar.MenuButtonItem
        Me.mnuMedium = New TD.SandBar.MenuButtonItem
        Me.mnuHigh = New TD.SandBar.MenuButtonItem
        Me.mnuSuperHigh = New TD.SandBar.MenuButtonItem
        Me.mnuRender = New TD.SandBar.MenuBarItem
        Me.statBar = New System.Windows.Forms.StatusBar
        Me.pnlLoc = New System.Windows.Forms.StatusBarPanel
        Me.pnlSpeed = New System.Windows.Forms.StatusBarPanel
        CType(Me.pnlLoc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlSpeed, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.AllowMerge = True
        Me.mnuMain.Guid = New System.Guid("9d65559e-7e4e-44b9-94ca-3a37bd6b82be")
        Me.mnuMain.Items.AddRange(New TD.SandBar.ToolbarItemBase() {Me.mnuRenderMode, Me.mnuRender})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.OwnerForm = Me
        Me.mnuMain.Size = New System.Drawing.Size(456, 22)
        Me.mnuMain.TabIndex = 1
        Me.mnuMain.Text = "Main Menu"
        '
        'mnuRenderMode
        '
        Me.mnuRenderMode.Items.AddRange(New TD.SandBar.ToolbarItemBase() {Me.mnuBSP, Me.mnuModel})
        Me.mnuRenderMode.Text = "Render &Mode"
        '
        'mnuBSP
        '
        Me.mnuBSP.Checked = True
        Me.mnuBSP.Text = "BSP"
        '
        'mnuModel
        '
        Me.mnuModel.Items.AddRange(New TD.SandBar.ToolbarItemBase() {Me.mnuLOD, Me.mnuCrap, Me.mnuSuperLow, Me.mnuLow, Me.mnuMedium, Me.mnuHigh, Me.mnuSuperHigh})
        Me.mnuModel.Text = "Models"
        '
        'mnuLOD
        '
        Me.mnuLOD.Enabled = False
        Me.mnuLOD.Text = "Level Of Detail"
        '
        'mnuCrap
        '
        Me.mnuCrap.BeginGroup = True
        Me.mnuCrap.Text = "Crap"
        '
        'mnuSuperLow
        '
        Me.mnuSuperLow.Text = "Super Low"
        '
        'mnuLow
        '
        Me.mnuLow.Text = "Low"
        '
        'mnuMedium
        '
        Me.mnuMedium.Text = "Medium"
        '
        'mnuHigh
        '
        Me.mnuHigh.Text = "High"
        '
        'mnuSuperHigh
        '
        Me.mnuSuperHigh.Text = "Super High"
        '
        'mnuRender
        '
        Me.mnuRender.MergeAction = Global.TD.SandBar.ItemMergeAction.Insert
        Me.mnuRender.Text = "&Render"
        Me.mnuRender.Visible = False
        '
        'statBar
        '
        Me.statBar.Location = New System.Drawing.Point(0, 327)
        Me.statBar.Name = "statBar"
        Me.statBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.pnlLoc, Me.pnlSpeed})
        Me.statBar.ShowPanels = True
        Me.statBar.Size = New System.Drawing.Size(456, 22)
        Me.statBar.TabIndex = 2
        Me.statBar.Text = "Ready..."
        '
        'pnlLoc
        '
        Me.pnlLoc.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring
        Me.pnlLoc.Text = "Location:"
        Me.pnlLoc.Width = 390
        '
        'pnlSpeed
        '
        Me.pnlSpeed.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Contents
        Me.pnlSpeed.Text = "Speed:"
        Me.pnlSpeed.Width = 50
        '
        'frmRender
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(456, 349)
        Me.Controls.Add(Me.statBar)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRender"
        Me.Text = "Game View"
        CType(Me.pnlLoc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlSpeed, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnuLOD As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuMain As TD.SandBar.MenuBar
    Friend WithEvents mnuRender As TD.SandBar.MenuBarItem
    Friend WithEvents statBar As System.Windows.Forms.StatusBar
    Friend WithEvents pnlLoc As System.Windows.Forms.StatusBarPanel
    Friend WithEvents pnlSpeed As System.Windows.Forms.StatusBarPanel

#End Region

End Class
