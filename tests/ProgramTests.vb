' Drives the main window through the WindowTests helpers. Each test calls Start, sometimes on a
' map file built by NewMap. It then checks the hierarchy tree, the Game View child and the Map
' value that opening and closing set. Tree nodes carry Tags.Scnr.HierarchyItem objects in their
' Tag, so the tests reach placed objects through nodScenery and nodCollections. The last test
' edits two items, writes them and closes the map. It then reopens the file with HaloMapStruct and
' reads the bytes back at the offsets the items recorded.
Imports [Shared]

''' <summary>
''' The main window: the start, File > Open and Close, the object tree and edits to placed objects.
''' </summary>
Public Class ProgramTests
    Inherits WindowTests

    <Fact>
    Public Sub TheStartShowsTheGameViewAsAnMdiChild()
        Main = Start()
        Assert.Same(Main, bspMain)
        Assert.Same(Main, Main.GameView.MdiParent)
        Assert.True(Main.GameView.Visible)
        ' Start was given no file, so the camera is still at the origin when the status bar is
        ' read after one Render call.
        Main.GameView.Rasterizer.Render()
        Assert.Equal("Camera Position: x: 0  y: 0  z: 0", Main.GameView.statBar.Panels(0).Text)
        Assert.Equal(Color.White.ToArgb, Main.GameView.VideoD.ClearColor.ToArgb)
    End Sub

    <Fact>
    Public Sub OpeningAMapFillsTheTreeAndClosingEmptiesIt()
        Main = Start(NewMap())
        ' Scenery text is the name, a space and the object name, so "rock_a" gives "rock_a rock"
        ' and an empty name gives " rock". An entry with no object shows " Null".
        Assert.Equal({"Objects", "Multiplayer", "AI"}, Main.trvHierarchy.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"rock_a rock", " rock", " Null"}, nodScenery.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Assert.Equal({"guns"}, nodCollections.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Dim Named As Tags.Scnr.HierarchyItem = nodScenery.Nodes(0).Tag
        Assert.Equal("rock_a", Named.Name)
        Assert.Equal({1.0F, 2.0F, 3.0F, 0.1F, 0.2F, 0.3F}, {Named.Location.X, Named.Location.Y, Named.Location.Z, Named.Location.Yaw, Named.Location.Pitch, Named.Location.Roll})
        Assert.IsType(Of Tags.Obje)(Named.Tag)
        Dim Unnamed As Tags.Scnr.HierarchyItem = nodScenery.Nodes(1).Tag
        Assert.Equal("", Unnamed.Name)
        Assert.Equal(4.0F, Unnamed.Location.X)
        ' The third scenery entry refers to no object, so its HierarchyItem.Tag is Nothing, which
        ' matches its " Null" text.
        Assert.Null(CType(nodScenery.Nodes(2).Tag, Tags.Scnr.HierarchyItem).Tag)
        Dim Collection As Tags.Scnr.HierarchyItem = nodCollections.Nodes(0).Tag
        Assert.Equal({7.0F, 8.0F, 9.0F}, {Collection.Location.X, Collection.Location.Y, Collection.Location.Z})
        Assert.Equal(30.0F, CType(Collection.Tag, Tags.Itmc).SpawnTime)
        ' ObjectNames holds only the one non-empty name, and the first structure's BSP holds two
        ' meshes.
        Assert.Equal({"rock_a"}, Main.GameView.Rasterizer.Scenario.ObjectNames)
        Assert.Equal(2, Main.GameView.Rasterizer.Scenario.Structures(0).Mesh.Meshes.Length)

        ' CloseMap must empty the tree, clear Map and leave Frame with no draw calls.
        Main.CloseMap()
        Assert.Equal(0, Main.trvHierarchy.Nodes.Count)
        Assert.Null(Map)
        Assert.Empty(Frame(Main))
    End Sub

    <Fact>
    Public Sub AMapWhoseCountRunsPastTheFileIsRefusedAndTheProgramGoesOn()
        Main = Start()
        ' A SceneryCount of 100000 gives a reflexive count larger than the file. OpenMap throws
        ' and Map stays Nothing, and a later OpenMap of a good map still fills three scenery
        ' nodes.
        Dim Refused As Exception = Assert.Throws(Of IO.InvalidDataException)(Sub() Main.OpenMap(NewMap(SceneryCount:=100000)))
        Assert.Equal("Reflexive count exceeds the map data.", Refused.Message)
        Assert.Null(Map)
        Main.OpenMap(NewMap())
        Assert.Equal(3, nodScenery.Nodes.Count)
    End Sub

    <Fact>
    Public Sub SelectingAPlacedObjectHandsItsModelToTheGameView()
        Main = Start(NewMap())
        ' The node with no object leaves the view with no model. The rock node hands over its
        ' model's own Mesh object, as Assert.Same requires.
        Main.trvHierarchy.SelectedNode = nodScenery.Nodes(2)
        Assert.Null(Main.GameView.Rasterizer.Model)
        Main.trvHierarchy.SelectedNode = nodScenery.Nodes(0)
        Dim Rock As Tags.Obje = CType(nodScenery.Nodes(0).Tag, Tags.Scnr.HierarchyItem).Tag
        Assert.Same(Rock.Properties.Model.Mesh, Main.GameView.Rasterizer.Model)
    End Sub

    <Fact>
    Public Sub TheMainWindowGoesOnOnceTheGameViewIsClosed()
        Main = Start(NewMap())
        Dim Closed As frmRender = Main.GameView
        Dim Rock As Tags.Obje = CType(nodScenery.Nodes(0).Tag, Tags.Scnr.HierarchyItem).Tag
        ' The Game View is closed before the selection and CloseMap, so both must run with no live
        ' view. The next OpenMap creates a new visible frmRender and new tag objects.
        Closed.Close()
        Main.trvHierarchy.SelectedNode = nodScenery.Nodes(0)
        Main.CloseMap()
        Assert.Equal(0, Main.trvHierarchy.Nodes.Count)
        Assert.Null(Map)
        Main.OpenMap(NewMap())
        Assert.NotSame(Closed, Main.GameView)
        Assert.True(Main.GameView.Visible)
        Assert.Equal({"rock_a"}, Main.GameView.Rasterizer.Scenario.ObjectNames)
        Assert.NotSame(Rock, CType(nodScenery.Nodes(0).Tag, Tags.Scnr.HierarchyItem).Tag)
    End Sub

    <Fact>
    Public Sub EditsToPlacedObjectsAreWrittenBackToTheirBytes()
        Dim File As String = NewMap()
        Main = Start(File)
        Dim Scenario As Tags.Scnr = Main.GameView.Rasterizer.Scenario
        Dim Rock As Tags.Scnr.HierarchyItem = nodScenery.Nodes(0).Tag
        Rock.Location.X = 11
        Rock.Location.Roll = 12
        ' The name index of -1 is read back below as the second of the two shorts at IndexOffset.
        Rock.Location.Name = -1
        Rock.Write()
        Dim Guns As Tags.Scnr.HierarchyItem = nodCollections.Nodes(0).Tag
        Guns.Location.Z = 13
        Guns.Location.Roll = 14
        Guns.Write()
        ' SetLocations changes the copy that the tree is built from, for placed types alone.
        Scenario.SetLocations(Rock)
        Scenario.SetLocations(Guns)
        ' After the rebuild, the rock node shows no name and X 11. The collection node still reads
        ' the map's Z of 9, not the 13 written.
        Scenario.GetHierarchy(Main.trvHierarchy)
        Assert.Equal(" rock", nodScenery.Nodes(0).Text)
        Assert.Equal(11.0F, CType(nodScenery.Nodes(0).Tag, Tags.Scnr.HierarchyItem).Location.X)
        Assert.Equal(9.0F, CType(nodCollections.Nodes(0).Tag, Tags.Scnr.HierarchyItem).Location.Z)
        Dim Combo As New ComboBox
        Scenario.FillCombo(Combo, "scen")
        Scenario.FillCombo(Combo, "itmc")
        Assert.Equal({"0. rock"}, Combo.Items.Cast(Of String))
        ' The collection's first permutation takes the rock's ID at +8.
        CType(Guns.Tag, Tags.Itmc)(0) = Rock.Tag
        ' The file is reopened only after CloseMap, so the reads see what was written.
        Main.CloseMap()

        Dim Written As New HaloMapStruct(File)
        Try
            Written.BR.BaseStream.Position = Rock.Location.IndexOffset
            Assert.Equal({0S, -1S}, {Written.BR.ReadInt16, Written.BR.ReadInt16})
            Written.BR.BaseStream.Position = Rock.Location.PositioningOffset
            ' The six singles at PositioningOffset are X, Y, Z, yaw, pitch and roll. Only the
            ' rock's X (11) and roll (12) differ from the map. The collection's bytes hold Z 13
            ' and roll 14, though its tree node kept 9.
            Assert.Equal({11.0F, 2.0F, 3.0F, 0.1F, 0.2F, 12.0F}, Enumerable.Range(0, 6).Select(Function(i) Written.BR.ReadSingle).ToArray)
            Written.BR.BaseStream.Position = Guns.Location.PositioningOffset
            Assert.Equal({7.0F, 8.0F, 13.0F, 0.4F, 0.5F, 14.0F}, Enumerable.Range(0, 6).Select(Function(i) Written.BR.ReadSingle).ToArray)
            ' The int at meta +4 is a map address. Subtracting MapMagic turns it into a file
            ' offset into the permutation block.
            Written.BR.BaseStream.Position = Written.Tags(MapBuilder.Itmc).MetaOffset + 4
            Written.BR.BaseStream.Position = Written.BR.ReadInt32 - Written.MapMagic + 8
            Assert.Equal(MapBuilder.ID(MapBuilder.Scen), Written.BR.ReadInt32)
        Finally
            ' Closing in Finally releases the file even when an assertion fails.
            Written.Close()
        End Try
    End Sub

End Class
