''' <summary>
''' Writes the tests' maps in the layout that HaloMapStruct reads: a scenario with three placed
''' scenery (named, unnamed and Null), a collection, a sky, and one structure BSP of two meshes whose
''' three shaders name two bitmaps, one of them in shared.map; mainmenu.map, shared.map and
''' single_player_shared.map are written beside it.
''' </summary>
Public Class MapBuilder

    ' The tags, by index: their classes and file names.
    Public Const Scnr = 0, Sbsp = 1, ShadWall = 2, BitmWall = 3, ShadFloor = 4, BitmFloor = 5, Scen = 6, Hlmt = 7, ModeRock = 8, Itmc = 9, Weap = 10, Sky = 11, ModeSky = 12
    Public Shared ReadOnly Classes() As String = {"scnr", "sbsp", "shad", "bitm", "shad", "bitm", "scen", "hlmt", "mode", "itmc", "weap", "sky ", "mode"}
    Public Shared ReadOnly Names() As String = {"scenarios\test\test", "scenarios\test\test_bsp", "shaders\wall", "bitmaps\wall", "shaders\floor", "bitmaps\floor", "scenery\rock", "scenery\rock", "scenery\rock", "collections\guns", "weapons\gun", "sky\clouds", "sky\clouds"}
    ' The address of the sbsp meta inside its BSP section.
    Public Const BspBase As Integer = &H10000000

    Private ReadOnly S As New IO.MemoryStream
    Private ReadOnly W As New IO.BinaryWriter(S)
    Private BspMeta As Long

    Public Shared Function ID(ByVal Tag As Integer) As Integer
        Return &HE1740000 + Tag * &H10001
    End Function

    Public Shared Sub Build(ByVal FileName As String, Optional ByVal WithSky As Boolean = True, Optional ByVal SceneryCount As Integer = 3)
        Dim B As New MapBuilder
        B.Write(WithSky, SceneryCount)
        IO.File.WriteAllBytes(FileName, B.S.ToArray)
        Dim Folder As String = IO.Path.GetDirectoryName(FileName)
        IO.File.WriteAllBytes(IO.Path.Combine(Folder, "mainmenu.map"), New Byte(15) {})
        IO.File.WriteAllBytes(IO.Path.Combine(Folder, "single_player_shared.map"), New Byte(15) {})
        ' The floor bitmap's 32 bytes lie at 16 in shared.map, each 7.
        Dim SharedMap(47) As Byte
        For i As Integer = 16 To 47 : SharedMap(i) = 7 : Next
        IO.File.WriteAllBytes(IO.Path.Combine(Folder, "shared.map"), SharedMap)
    End Sub

    Private Function Alloc(ByVal Count As Integer) As Long
        Alloc = S.Length
        S.SetLength(S.Length + Count)
    End Function

    Private Sub Put(ByVal At As Long, ByVal ParamArray Values() As Object)
        S.Position = At
        For Each V As Object In Values
            If TypeOf V Is Integer Then
                W.Write(CInt(V))
            ElseIf TypeOf V Is Short Then
                W.Write(CShort(V))
            ElseIf TypeOf V Is Single Then
                W.Write(CSng(V))
            Else
                W.Write(Text.Encoding.ASCII.GetBytes(CStr(V)))
            End If
        Next
    End Sub

    Private Function Table(ByVal List() As String) As Long()
        Dim Index As Long = Alloc(List.Length * 4)
        Dim Start As Long = S.Length
        For i As Integer = 0 To List.Length - 1
            Put(Index + i * 4, CInt(S.Length - Start))
            Put(Alloc(List(i).Length + 1), List(i))
        Next
        Return {Index, Start}
    End Function

    ' An address in the tag data: the file offset less 2^31, so MapMagic is -2^31.
    Private Function Ptr(ByVal At As Long) As Integer
        Return CInt(At + Integer.MinValue)
    End Function

    Private Function BspPtr(ByVal At As Long) As Integer
        Return CInt(At - BspMeta + BspBase)
    End Function

    ' A block of Count entries of Size bytes, with its count and address written at Reflexive.
    Private Function Block(ByVal Reflexive As Long, ByVal Count As Integer, ByVal Size As Integer) As Long
        Block = Alloc(Count * Size)
        Put(Reflexive, Count, Ptr(Block))
    End Function

    ''' <summary>
    ''' MeshHeader's fields at At and its raw data: one triangle a part, each part drawing with
    ''' the shader given; vertex j lies at (j, 2j, 3j).
    ''' </summary>
    Private Sub Geometry(ByVal At As Long, ByVal Verts As Short, ByVal InBsp As Boolean, ByVal ParamArray Shaders() As Short)
        Dim Tris As Short = CShort(Shaders.Length)
        Dim Sizes() As Integer = {72 * Tris, 6 * Tris, 12 * Verts, 8 * Verts}
        Dim Raw As Long = Alloc(24 + Sizes.Sum)
        Dim Table As Long = Alloc(64)
        Dim Offset As Integer = 0
        For k As Integer = 0 To 3
            Put(Table + k * 16 + 8, Sizes(k), Offset)
            Offset += Sizes(k)
        Next
        Put(At, Verts, Tris)
        Put(At + 40, CInt(Raw), 24 + Sizes.Sum, 16, Sizes.Sum, 4, If(InBsp, BspPtr(Table), Ptr(Table)))
        Dim Data As Long = Raw + 24
        For t As Integer = 0 To Tris - 1
            Put(Data + t * 72 + 4, Shaders(t), CShort(t * 3), 3S)
            Put(Data + Sizes(0) + t * 6, CShort(t Mod Verts), CShort((t + 1) Mod Verts), CShort((t + 2) Mod Verts))
        Next
        For j As Integer = 0 To Verts - 1
            Put(Data + Sizes(0) + Sizes(1) + j * 12, CSng(j), CSng(2 * j), CSng(3 * j))
            Put(Data + Sizes(0) + Sizes(1) + Sizes(2) + j * 8, CSng(j / Verts), 0.5F)
        Next
    End Sub

    ' A mode tag of one region, "base" or "sky", whose permutations draw the sections given.
    Private Sub Model(ByVal Meta As Long, ByVal RegionName As Integer, ByVal Permutations()() As Short, ByVal Verts() As Short)
        Dim Region As Long = Block(Meta + 28, 1, 16)
        Put(Region, RegionName)
        Dim Perms As Long = Block(Region + 8, Permutations.Length, 16)
        For p As Integer = 0 To Permutations.Length - 1
            Put(Perms + p * 16, 2 + p)
            For l As Integer = 0 To 5 : Put(Perms + p * 16 + 4 + l * 2, Permutations(p)(l)) : Next
        Next
        Dim Sections As Long = Block(Meta + 36, Verts.Length, 92)
        For i As Integer = 0 To Verts.Length - 1
            Geometry(Sections + i * 92 + 4, Verts(i), False, 0S)
        Next
    End Sub

    Private Sub Write(ByVal WithSky As Boolean, ByVal SceneryCount As Integer)
        Dim n As Integer = Names.Length
        Alloc(2048)
        Put(0, "head")
        ' String IDs 1 to 4, then the file names, each table after its index of offsets.
        Dim Strings() As Long = Table({"", "base", "default", "damaged", "sky"})
        Put(&H16C, CInt(Strings(0)), CInt(Strings(1)))
        Dim Files() As Long = Table(Names)
        Put(&H2C4, CInt(Files(1)))
        Put(&H2CC, CInt(Files(0)))
        Put(&H198, "test")

        ' The index: a 32-byte header, no tag classes, then the tag table; the metas follow it.
        Dim IndexAt As Long = Alloc(32 + n * 16)
        Put(&H10, CInt(IndexAt), 32 + n * 16)
        Put(IndexAt, Ptr(IndexAt + 32), 0, Ptr(IndexAt + 32), ID(Scnr))
        Put(IndexAt + &H18, n)
        Dim Sizes() As Integer = {824, 0, 192, 192, 192, 192, 60, 8, 44, 28, 60, 64, 44}
        Dim Meta(n - 1) As Long
        For i As Integer = 0 To n - 1
            Meta(i) = Alloc(Sizes(i))
            Put(IndexAt + 32 + i * 16, StrReverse(Classes(i)), ID(i), If(i = Sbsp, 0, Ptr(Meta(i))), Sizes(i))
        Next

        ' Shaders: the bitmap's ID at +4 of the block at +12; bitmaps: one 116-byte entry at +68.
        For Each Pair As Integer() In {New Integer() {ShadWall, BitmWall}, New Integer() {ShadFloor, BitmFloor}}
            Put(Block(Meta(Pair(0)) + 12, 1, 16) + 4, ID(Pair(1)))
        Next
        Dim Wall As Long = Block(Meta(BitmWall) + 68, 1, 116)
        Put(Wall + 4, 4S, 2S)
        Put(Wall + 12, 11S)
        Put(Wall + 28, CInt(Alloc(32)))
        Put(Wall + 52, 32)
        Dim Floor As Long = Block(Meta(BitmFloor) + 68, 1, 116)
        Put(Floor + 4, 8S, 8S)
        Put(Floor + 12, 14S)
        Put(Floor + 28, &H80000010)
        Put(Floor + 52, 32)

        ' Objects and their models: rock draws section 0 or 1 by level, damaged section 2.
        Put(Meta(Scen) + 4, 1.5F)
        Put(Meta(Scen) + 56, ID(Hlmt))
        Put(Meta(Weap) + 56, -1)
        Put(Meta(Hlmt) + 4, ID(ModeRock))
        Model(Meta(ModeRock), 1, {New Short() {0, 0, 0, 1, 1, 1}, New Short() {2, 2, 2, 2, 2, 2}}, {3, 4, 5})
        Model(Meta(ModeSky), 4, {New Short() {0, 0, 0, 0, 0, 0}}, {6})
        Put(Block(Meta(Itmc), 1, 16), 1.0F, 0, ID(Weap))
        ' Sky: its model's ID at +4, fog and colours from +20.
        Put(Meta(Sky) + 4, ID(ModeSky))
        Put(Meta(Sky) + 20, 100.0F, 0.5F)
        Put(Meta(Sky) + 36, 1.0F, 0.5F, 0.0F, 10.0F, 0.5F, 0.25F, 1.0F)

        ' The scenario's sky, object names, scenery, palette and collection.
        If WithSky Then Put(Block(Meta(Scnr) + 8, 1, 8) + 4, ID(Sky))
        Put(Block(Meta(Scnr) + 72, 1, 36), "rock_a")
        Dim Scenery As Long = Block(Meta(Scnr) + 80, 3, 92)
        Put(Meta(Scnr) + 80, SceneryCount)
        Put(Scenery, 0S, 0S, 0, 1.0F, 2.0F, 3.0F, 0.1F, 0.2F, 0.3F)
        Put(Scenery + 92, 0S, -1S, 0, 4.0F, 5.0F, 6.0F)
        Put(Scenery + 184, 1S, -1S)
        Dim Palette As Long = Block(Meta(Scnr) + 88, 2, 40)
        Put(Palette + 4, ID(Scen))
        Put(Palette + 44, -1)
        Dim Collection As Long = Block(Meta(Scnr) + 288, 1, 144)
        Put(Collection + 64, 7.0F, 8.0F, 9.0F, 0.4F, 0.5F, 0.6F)
        Put(Collection + 92, ID(Itmc))

        ' The BSP section: its 16-byte header, then the sbsp meta with two meshes and three
        ' shaders, the third naming the first's shader again.
        Dim Section As Long = Alloc(16)
        BspMeta = Alloc(&HBC)
        Put(Section, &HBC, BspBase)
        Dim Bsp As Long = Block(Meta(Scnr) + 528, 1, 68)
        Put(Bsp, CInt(Section), 16 + &HBC, BspBase - 16, 0, StrReverse("sbsp"), ID(Sbsp))
        Dim Meshes As Long = Alloc(2 * &HB0)
        Dim Shaders As Long = Alloc(3 * 32)
        Put(BspMeta + &HAC, 2, BspPtr(Meshes), 3, BspPtr(Shaders))
        For k As Integer = 0 To 2
            Put(Shaders + k * 32 + &HC, ID(If(k = 1, ShadFloor, ShadWall)))
        Next
        Geometry(Meshes, 4, True, 0S, 1S)
        Geometry(Meshes + &HB0, 3, True, 2S)
    End Sub

End Class
