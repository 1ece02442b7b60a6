' A plain stand-in for the SandBar menu library (namespace TD.SandBar), written for this project on MenuStrip and ToolStripMenuItem.
Namespace TD.SandBar

    Public Enum ItemMergeAction
        Add
        Insert
        Replace
    End Enum

    Public Class MenuBar
        Inherits MenuStrip
        Public Property Guid As System.Guid
        Private Owner As Form

        ' The bar is its form's main menu, so an MDI child's bar merges into its parent's.
        Public Property OwnerForm As Form
            Get
                Return Owner
            End Get
            Set(value As Form)
                Owner = value
                value.MainMenuStrip = Me
            End Set
        End Property

        ' A bar whose items have merged into its MDI parent's is hidden.
        Protected Overrides Sub OnLayout(e As LayoutEventArgs)
            MyBase.OnLayout(e)
            Visible = Items.Count > 0
        End Sub

        ' As on Windows' own menu bars, a mnemonic letter opens a menu only while Alt is held.
        Protected Overrides Function ProcessMnemonic(charCode As Char) As Boolean
            If (ModifierKeys And Keys.Alt) = 0 Then Return False
            Return MyBase.ProcessMnemonic(charCode)
        End Function
    End Class

    Public MustInherit Class ToolbarItemBase
        Inherits ToolStripMenuItem

        Public Event Activate As EventHandler

        Public ReadOnly Property Items As ItemCollection
            Get
                Return New ItemCollection(DropDownItems)
            End Get
        End Property

        ' ToolStripItem.Visible answers False while the menu is closed; Available keeps the set value.
        Public Shadows Property Visible As Boolean
            Get
                Return Available
            End Get
            Set(value As Boolean)
                Available = value
            End Set
        End Property

        Public Shadows ReadOnly Property Parent As ToolbarItemBase
            Get
                Return TryCast(OwnerItem, ToolbarItemBase)
            End Get
        End Property

        ' When True, a separator line is drawn before the item.
        Public Property BeginGroup As Boolean

        Public Shadows Property MergeAction As ItemMergeAction

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            RaiseEvent Activate(Me, e)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not BeginGroup Then Return
            If IsOnDropDown Then
                e.Graphics.DrawLine(SystemPens.ControlDark, 0, 0, Width, 0)
            Else
                e.Graphics.DrawLine(SystemPens.ControlDark, 0, 0, 0, Height)
            End If
        End Sub
    End Class

    ' The items that an item holds, each read back as a ToolbarItemBase.
    Public Class ItemCollection
        Private ReadOnly Inner As ToolStripItemCollection

        Public Sub New(ByVal Items As ToolStripItemCollection)
            Inner = Items
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As ToolbarItemBase
            Get
                Return CType(Inner(Index), ToolbarItemBase)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Inner.Count
            End Get
        End Property

        Public Sub Add(ByVal Item As ToolbarItemBase)
            Inner.Add(Item)
        End Sub

        Public Sub AddRange(ByVal Items() As ToolbarItemBase)
            Inner.AddRange(Items)
        End Sub

        Public Sub Clear()
            Inner.Clear()
        End Sub
    End Class

    Public Class MenuBarItem
        Inherits ToolbarItemBase
    End Class

    Public Class MenuButtonItem
        Inherits ToolbarItemBase
    End Class

End Namespace
