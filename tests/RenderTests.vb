' Checks what the Game View's Direct3D device is given for a loaded map: vertex and index buffers,
' textures, fill modes, draw order, fog states, and its reset and resize handling. Tests start on
' a NewMap file and switch rasterizer settings with text commands passed through Type. Each test
' reads one frame's DrawCall list from Frame, and DrawsOf narrows that list to the buffers of the
' BSP meshes or a model's sections. The Bsp property reads the first structure of the current
' scenario, so it works only while a map is open.
Imports Microsoft.DirectX.Direct3D
Imports FillModes = Microsoft.DirectX.Direct3D.FillMode

''' <summary>
''' What the Game View draws, read from the stand-in device: the BSP with its textures in each fill
''' mode, models at each level of detail, the sky, and the device's reset and resize.
''' </summary>
Public Class RenderTests
    Inherits WindowTests

    Private ReadOnly Property Bsp() As BinaryStatePartition
        Get
            Return Main.GameView.Rasterizer.Scenario.Structures(0).Mesh
        End Get
    End Property

    <Fact>
    Public Sub TheBspLoadsEachMeshIntoItsBuffersAndRefillsThemOnReset()
        Main = Start(NewMap())
        ' Lock(0, 0) returns the whole buffer as an array. Mesh 0 has four vertices and six
        ' indices, which make two triangles. Mesh 1 has three indices, one triangle.
        Dim Vertices() As CustomVertex.PositionTextured = Bsp.Meshes(0).VertexBuffer.Lock(0, 0)
        Assert.Equal(4, Vertices.Length)
        Assert.Equal({1.0F, 2.0F, 3.0F, 0.25F, 0.5F}, {Vertices(1).X, Vertices(1).Y, Vertices(1).Z, Vertices(1).Tu, Vertices(1).Tv})
        Assert.Equal({0S, 1S, 2S, 1S, 2S, 3S}, CType(Bsp.Meshes(0).IndexBuffer.Lock(0, 0), Short()))
        Assert.Equal({0S, 1S, 2S}, CType(Bsp.Meshes(1).IndexBuffer.Lock(0, 0), Short()))
        ' The array is cleared and the device reset, and vertex 1's Z is back to 3. So the reset
        ' handler refills the buffer from the mesh data into this same array.
        Array.Clear(Vertices, 0, 4)
        Main.GameView.VideoD.Reset()
        Assert.Equal(3.0F, Vertices(1).Z)
    End Sub

    <Fact>
    Public Sub ShadersGetTheirBitmapsAndANameSeenBeforeSharesItsEntry()
        Main = Start(NewMap())
        ' Shader 0's bitmap is an uncompressed 4x2 A8R8G8B8 texture.
        Dim Wall As SurfaceDescription = CType(Bsp.Shaders(0).Texture, Texture).GetLevelDescription(0)
        Assert.Equal({4, 2, Format.A8R8G8B8}, {Wall.Width, Wall.Height, Wall.Format})
        ' The floor's pixels lie in shared.map.
        Dim Floor As Texture = Bsp.Shaders(1).Texture
        ' An 8x8 DXT1 image is four 4x4 blocks of 8 bytes each, which is why exactly 32 bytes are
        ' compared.
        Assert.Equal({8, 8, Format.Dxt1}, {Floor.GetLevelDescription(0).Width, Floor.GetLevelDescription(0).Height, Floor.GetLevelDescription(0).Format})
        Assert.Equal(Enumerable.Repeat(CByte(7), 32), Floor.LockRectangle(0, LockFlags.None).ToArray)
        Assert.Null(Bsp.Shaders(2).Texture)
        ' Mesh 1's submesh uses shader index 0 rather than a new slot, so the repeated shader name
        ' reuses the first entry.
        Assert.Equal(0S, Bsp.Meshes(1).SubMeshes(0).ShaderIndex)
    End Sub

    <Fact>
    Public Sub EachFillModeDrawsTheBspAsMeshHeaderSays()
        Main = Start(NewMap())
        Dim Wall As BaseTexture = Bsp.Shaders(0).Texture, Floor As BaseTexture = Bsp.Shaders(1).Texture
        ' Each untextured mode gives one call per submesh, three in all, with no texture bound.
        ' VERTEX maps to Point, SHADED to Solid and WIREFRAME to WireFrame.
        For Each Command As String In {"RASTERIZER_VERTEX", "RASTERIZER_WIREFRAME", "RASTERIZER_SHADED"}
            Type(Main, Command & " TRUE")
            Dim Calls As List(Of DrawCall) = DrawsOf(Frame(Main), Bsp.Meshes)
            Assert.Equal(3, Calls.Count)
            Assert.All(Calls, Sub(c) Assert.Null(c.Texture))
            Assert.Equal(If(Command = "RASTERIZER_VERTEX", FillModes.Point, If(Command = "RASTERIZER_SHADED", FillModes.Solid, FillModes.WireFrame)), Calls(0).FillMode)
        Next
        ' With SHADED off, the textured pass binds wall, floor, wall. Mesh 0's second submesh
        ' starts at index 3, and every draw is one triangle.
        Type(Main, "RASTERIZER_SHADED FALSE")
        Dim Textured As List(Of DrawCall) = DrawsOf(Frame(Main), Bsp.Meshes)
        Assert.Equal({Wall, Floor, Wall}, Textured.Select(Function(c) c.Texture))
        Assert.Equal({0, 3, 0}, Textured.Select(Function(c) c.StartIndex))
        Assert.All(Textured, Sub(c) Assert.Equal({FillModes.Solid, 1}, {c.FillMode, c.PrimitiveCount}))
        ' The wireframe pass follows each mesh's solid one.
        For Each Command As String In {"RASTERIZER_SHADED_WIREFRAME", "DEBUG_STRUCTURE"}
            Type(Main, Command & " TRUE")
            Dim Calls As List(Of DrawCall) = DrawsOf(Frame(Main), Bsp.Meshes)
            ' There are five calls. Mesh 0's two solid submeshes come first, then one wireframe
            ' over its 2 primitives, then mesh 1's solid submesh and its 1-primitive wireframe.
            ' Only DEBUG_STRUCTURE keeps a texture on the first solid call, and the wireframe at
            ' position 2 has none.
            Assert.Equal({FillModes.Solid, FillModes.Solid, FillModes.WireFrame, FillModes.Solid, FillModes.WireFrame}, Calls.Select(Function(c) c.FillMode).ToArray)
            Assert.Equal({Command = "DEBUG_STRUCTURE", False}, {Not Calls(0).Texture Is Nothing, Not Calls(2).Texture Is Nothing})
            Assert.Equal({2, 1}, {Calls(2).PrimitiveCount, Calls(4).PrimitiveCount})
            Assert.Equal(CustomVertex.PositionTextured.Format, Calls(2).VertexFormat)
        Next
    End Sub

    <Fact>
    Public Sub AModelHasItsRegionsAndPermutations()
        Main = Start(NewMap())
        ' The Model is built directly from the ModeRock tag index. It has one region, "base", with
        ' two permutations, and three sections of 3, 4 and 5 vertices.
        Dim Rock As New Model(MapBuilder.ModeRock)
        Assert.Equal("base", Rock.Details(0).ScriptName)
        Assert.Equal({"default", "damaged"}, Rock.Details(0).Permutations.Select(Function(p) p.ScriptName))
        Assert.True(Rock.Local)
        Assert.Equal({3S, 4S, 5S}, Rock.Sections.Select(Function(s) s.NumVerts))
    End Sub

    <Fact>
    Public Sub TheModelsModeDrawsTheCheckedPermutationAtTheChosenLevel()
        Main = Start(NewMap())
        Main.trvHierarchy.SelectedNode = nodScenery.Nodes(0)
        Dim Rock As Model = Main.GameView.Rasterizer.Model
        Dim View As frmRender = Main.GameView
        ' Model mode sets RenderModel, shows mnuRender built from the regions and starts at
        ' SuperHigh with the first permutation checked. That combination draws section 1 as the
        ' frame's single call.
        View.mnuModel.PerformClick()
        Assert.Equal({True, True, True}, {RenderModel, View.mnuRender.Visible, View.mnuSuperHigh.Checked})
        Assert.Equal(Model.LOD_Class.SuperHigh, LOD)
        Assert.Equal("base", View.mnuRender.Items(0).Text)
        Assert.Equal({"default", "damaged"}, {View.mnuRender.Items(0).Items(0).Text, View.mnuRender.Items(0).Items(1).Text})
        Assert.Equal({True, False}, {View.mnuRender.Items(0).Items(0).Checked, View.mnuRender.Items(0).Items(1).Checked})
        Assert.Same(Rock.Sections(1).VertexBuffer, Frame(Main).Single.VertexBuffer)
        ' Crap LOD draws section 0 for the same permutation. Checking "damaged" moves the draw to
        ' section 2, so the section depends on both the permutation and the LOD.
        View.mnuCrap.PerformClick()
        Assert.Equal({Model.LOD_Class.Crap, True, False}, {LOD, View.mnuCrap.Checked, View.mnuSuperHigh.Checked})
        Assert.Same(Rock.Sections(0).VertexBuffer, Frame(Main).Single.VertexBuffer)
        View.mnuRender.Items(0).Items(1).PerformClick()
        Assert.Equal({False, True}, {View.mnuRender.Items(0).Items(0).Checked, View.mnuRender.Items(0).Items(1).Checked})
        Assert.Same(Rock.Sections(2).VertexBuffer, Frame(Main).Single.VertexBuffer)
        ' Returning to BSP mode clears RenderModel, hides the menu and removes all its items.
        View.mnuBSP.PerformClick()
        Assert.Equal({False, False, True}, {RenderModel, View.mnuRender.Visible, View.mnuBSP.Checked})
        Assert.Equal(0, View.mnuRender.Items.Count)
    End Sub

    <Fact>
    Public Sub TheSkySetsTheFogAndDrawsItsModelUntilSkyFalse()
        Main = Start(NewMap())
        Dim Fog As New Sky
        ' Sky.Load reads the ambient colour 255, 128, 0 from the sky tag. The rasterizer's
        ' SkyModel has one six-vertex section, drawn once per frame.
        Fog.Load(Map, MapBuilder.Sky)
        Assert.Equal(Color.FromArgb(255, 128, 0).ToArgb, Fog.AmbientColor.ToArgb)
        Dim SkyModel As Model = Main.GameView.Rasterizer.SkyModel
        Assert.Equal(6, SkyModel.Sections(0).NumVerts)
        Dim Drawn As List(Of DrawCall) = Frame(Main)
        Assert.Single(DrawsOf(Drawn, SkyModel.Sections))
        ' Every call in the frame has fog on, and the device holds the sky's fog colour, start 10,
        ' end 100 and density 0.5.
        Assert.All(Drawn, Sub(c) Assert.True(c.FogEnable))
        With Main.GameView.VideoD.RenderState
            Assert.Equal({Color.FromArgb(128, 64, 255).ToArgb, 10, 100, 0.5}, {.FogColor.ToArgb, .FogStart, .FogEnd, .FogDensity})
        End With
        ' SKY FALSE drops the sky draw and turns fog off for every call. SKY TRUE brings the draw
        ' back.
        Type(Main, "SKY FALSE")
        Drawn = Frame(Main)
        Assert.Empty(DrawsOf(Drawn, SkyModel.Sections))
        Assert.All(Drawn, Sub(c) Assert.False(c.FogEnable))
        Type(Main, "SKY TRUE")
        Assert.Single(DrawsOf(Frame(Main), SkyModel.Sections))
    End Sub

    <Fact>
    Public Sub AScenarioWithoutASkyRendersWithoutFog()
        ' WithSky:=False leaves SkyModel as Nothing. The three BSP draws still happen, all without
        ' fog.
        Main = Start(NewMap(WithSky:=False))
        Assert.Null(Main.GameView.Rasterizer.SkyModel)
        Dim Drawn As List(Of DrawCall) = Frame(Main)
        Assert.Equal(3, DrawsOf(Drawn, Bsp.Meshes).Count)
        Assert.All(Drawn, Sub(c) Assert.False(c.FogEnable))
    End Sub

    <Fact>
    Public Sub ACollectionWhoseObjectIsMissingIsPassedOver()
        Dim File As String = NewMap()
        Dim Edited As New [Shared].HaloMapStruct(File)
        ' This writes -1 over the collection's first permutation ID before Start, so the
        ' collection points at no object. Loading must pass over it, and the frame still has the
        ' three BSP draws.
        Edited.BR.BaseStream.Position = Edited.Tags(MapBuilder.Itmc).MetaOffset + 4
        Edited.BW.BaseStream.Position = Edited.BR.ReadInt32 - Edited.MapMagic + 8
        Edited.BW.Write(-1)
        Edited.Close()
        Main = Start(File)
        Assert.Equal(3, DrawsOf(Frame(Main), Bsp.Meshes).Count)
    End Sub

    <Fact>
    Public Sub TheDeviceResetsItsStatesAndIgnoresResizesWhileMinimized()
        Main = Start()
        Dim Device As Device = Main.GameView.VideoD
        Device.RenderState.CullMode = Cull.None
        Device.RenderState.Lighting = True
        ' Resizing the view restores clockwise culling, lighting off and z-buffer on over the
        ' states changed just above.
        Main.GameView.Width += 10
        Assert.Equal({Cull.Clockwise, False, True}, {Device.RenderState.CullMode, Device.RenderState.Lighting, Device.RenderState.ZBufferEnable})
        ' A Game View whose main window is minimized cancels the resize and keeps its states.
        Dim Minimized As New frmRender
        Minimized.MdiParent = New Form With {.IsMdiContainer = True, .WindowState = FormWindowState.Minimized}
        Dim Resizing As New ComponentModel.CancelEventArgs
        Minimized.DeviceResize(Device, Resizing)
        Assert.True(Resizing.Cancel)
        Device.RenderState.CullMode = Cull.None
        ' A reset on the minimized view leaves CullMode at None.
        Minimized.DeviceReset(Device, EventArgs.Empty)
        Assert.Equal(Cull.None, Device.RenderState.CullMode)
    End Sub

    <Fact>
    Public Sub OptionsPicksTheDeviceTypeByNameOrNumber()
        ' Options.ini is read first and written back in Finally because the loop overwrites it.
        ' VideoMode takes an enum name or a number, and here "3" yields Software.
        Dim Options As String = IO.Path.Combine(Application.StartupPath, "Data", "Options.ini")
        Dim Kept As String = IO.File.ReadAllText(Options)
        Try
            For Each Mode As String() In {New String() {"ReferenceRasterizer", "Reference"}, New String() {"3", "Software"}}
                IO.File.WriteAllText(Options, "VideoMode " & Mode(0) & vbCrLf)
                Main = Start()
                Assert.Equal(Mode(1), Main.GameView.VideoD.DeviceType.ToString)
                Main.Close()
            Next
        Finally
            IO.File.WriteAllText(Options, Kept)
            Main = Nothing
        End Try
    End Sub

End Class
