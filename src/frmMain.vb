Option Explicit On 

Imports [Shared]

''' <summary>
''' The main window: an MDI container holding the scenario's object tree and the Game View, and
''' opening and closing one map at a time.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public GameView As frmRender

    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The rasterizer reads bspMain and GameView on every frame, so both are set before the
        ' Game View is shown.
        bspMain = Me
        ShowGameView()
    End Sub

    Private Sub ShowGameView()
        GameView = New frmRender
        GameView.MdiParent = Me
        GameView.Show()
    End Sub

    ''' <summary>
    ''' The Game View has let its rasterizer go by now, so only the map's file is closed.
    ''' </summary>
    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        If Not Map Is Nothing Then Map.Close()
        Map = Nothing
    End Sub

    Private Sub mnuOpen_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOpen.Activate
        Dim dlgOpen As New OpenFileDialog
        dlgOpen.Filter = "Xbox Maps (*.map)|*.map"
        If dlgOpen.ShowDialog(Me) = DialogResult.OK Then
            Try
                OpenMap(dlgOpen.FileName)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
            End Try
        End If
    End Sub

    Private Sub mnuClose_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClose.Activate
        CloseMap()
        If Not GameView.Rasterizer Is Nothing Then GameView.Rasterizer.Render()
    End Sub

    ''' <summary>
    ''' A map that the code refuses is closed again and its exception passed on. A Game View
    ''' that has been closed (its Rasterizer is Nothing then) is shown again first.
    ''' </summary>
    Public Sub OpenMap(ByVal FileName As String)
        CloseMap()
        If GameView.Rasterizer Is Nothing Then ShowGameView()
        Map = New HaloMapStruct(FileName)
        Try
            GameView.Rasterizer.MapOpened(Map)
        Catch
            CloseMap()
            Throw
        End Try
        GameView.Rasterizer.Render()
    End Sub

    ''' <summary>
    ''' Closing the map's file makes the edits written through Map.BW reach the disk. With the
    ''' Game View closed, the tag cache alone is started over.
    ''' </summary>
    Public Sub CloseMap()
        If Map Is Nothing Then Exit Sub
        If GameView.Rasterizer Is Nothing Then
            Tags.StartOver()
        Else
            GameView.Rasterizer.MapClosed()
            GameView.Rasterizer.Model = Nothing
        End If
        trvHierarchy.Nodes.Clear()
        Map.Close()
        Map = Nothing
    End Sub

    ''' <summary>
    ''' A placed object with a model becomes the Game View's model.
    ''' </summary>
    Private Sub trvHierarchy_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvHierarchy.AfterSelect
        If GameView.Rasterizer Is Nothing OrElse Not TypeOf e.Node.Tag Is Tags.Scnr.HierarchyItem Then Exit Sub
        Dim Placed As Tags.Obje = TryCast(CType(e.Node.Tag, Tags.Scnr.HierarchyItem).Tag, Tags.Obje)
        If Not Placed Is Nothing AndAlso Not Placed.Properties Is Nothing AndAlso Not Placed.Properties.Model Is Nothing Then
            GameView.Rasterizer.Model = Placed.Properties.Model.Mesh
            GameView.SetModel()
            GameView.Rasterizer.Render()
        End If
    End Sub

End Class
