Option Explicit On 

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
    Friend WithEvents mnuFile As TD.SandBar.MenuBarItem
    Friend WithEvents mnuOpen As TD.SandBar.MenuButtonItem
    Friend WithEvents mnuClose As TD.SandBar.MenuButtonItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mnuMain = New TD.SandBar.MenuBar
        Me.mnuFile = New TD.SandBar.MenuBarItem
        Me.mnuOpen = New TD.SandBar.MenuButtonItem
        Me.mnuClose = New TD.SandBar.MenuButtonItem
        Me.trvHierarchy = New System.Windows.Forms.TreeView
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New TD.SandBar.ToolbarItemBase() {Me.mnuFile})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.OwnerForm = Me
        Me.mnuMain.Size = New System.Drawing.Size(792, 22)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "Main Menu"
        '
        'mnuFile
        '
        Me.mnuFile.Items.AddRange(New TD.SandBar.ToolbarItemBase() {Me.mnuOpen, Me.mnuClose})
        Me.mnuFile.Text = "&File"
        '
        'mnuOpen
        '
        Me.mnuOpen.Text = "&Open..."
        '
        'mnuClose
        '
        Me.mnuClose.Text = "&Close"
        '
        'trvHierarchy
        '
        Me.trvHierarchy.Dock = System.Windows.Forms.DockStyle.Left
        Me.trvHierarchy.Location = New System.Drawing.Point(0, 22)
        Me.trvHierarchy.Name = "trvHierarchy"
        Me.trvHierarchy.Size = New System.Drawing.Size(240, 551)
        Me.trvHierarchy.TabIndex = 1
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(792, 573)
        Me.Controls.Add(Me.trvHierarchy)
        Me.Controls.Add(Me.mnuMain)
        Me.IsMdiContainer = True
        Me.Name = "frmMain"
        Me.Text = "XapienC"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mnuMain As TD.SandBar.MenuBar
    Friend WithEvents trvHierarchy As System.Windows.Forms.TreeView

#End Region

End Class
