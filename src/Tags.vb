' Reads tag data from an open map file through the shared reader Map.BR and builds linked objects
' from it. It draws them with Direct3D and lists them in a tree view and combo boxes for editing.
' Scnr's constructor loads the scenario: it reads type palettes, placed instances, BSPs, object
' names and item collections. Loading each palette entry pulls in its model chain through Obje,
' Hlmt and Mode. Every nested tag is built through NewTag, which caches objects by tag index in a
' module-level array, so tags that several entries share are built once and then reused until
' StartOver clears the cache. Offsets recorded while reading let HierarchyItem.Write and
' Itmc.Items write edits back through Map.BW to the same bytes.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports [Shared]

Public Module Tags

    ''' <summary>
    ''' Cache of tags built by NewTag, searched linearly by Number (the tag index). Nothing means no
    ''' tag is loaded yet. The cache lives as long as the module, so it carries over between
    ''' scenarios unless StartOver runs.
    ''' </summary>
    Private TagsLoaded As TagFindStruct()
    Private Structure TagFindStruct
        Dim Tag As Tag
        Dim Number As Integer
    End Structure
    ''' <summary>
    ''' Without this reset, NewTag would keep returning objects read from an earlier map whenever a
    ''' tag index repeats.
    ''' </summary>
    Public Sub StartOver()
        TagsLoaded = Nothing
    End Sub

    ''' <summary>
    ''' Grows the cache by exactly one slot and fills it. For example, a three-entry array becomes
    ''' length 4 after ReDim Preserve(3), and the new tag lands in slot 3. The key is taken from
    ''' Tag.TagIndex, so the constructor must have set it.
    ''' </summary>
    Private Sub AddTag(ByRef Tag As Tag)
        If IsNothing(TagsLoaded) Then
            ReDim TagsLoaded(0)
        Else
            ReDim Preserve TagsLoaded(TagsLoaded.Length)
        End If
        TagsLoaded(TagsLoaded.Length - 1).Tag = Tag
        TagsLoaded(TagsLoaded.Length - 1).Number = Tag.TagIndex
    End Sub

    ''' <summary>
    ''' Returns Nothing for a negative index and the cached object for an index already loaded;
    ''' otherwise it constructs and caches a new tag. Types missing from the explicit list are built
    ''' by reflection with the index as the single constructor argument, so such a type needs a
    ''' public constructor taking one integer.
    ''' </summary>
    Private Function NewTag(ByVal nTag As Integer, ByVal TagType As Type) As Tag
        ' Args is used only by the Activator branch below.
        Dim Args(0) As Object
        Args(0) = nTag

        If nTag < 0 Then Return Nothing

        If CanLoad(nTag) Then
            Dim T As Tag
            If TagType Is GetType(Obje) Then
                T = New Obje(nTag)
            ElseIf TagType Is GetType(Hlmt) Then
                T = New Hlmt(nTag)
            ElseIf TagType Is GetType(Mode) Then
                T = New Mode(nTag)
            ElseIf TagType Is GetType(Sbsp) Then
                T = New Sbsp(nTag)
            Else
                ' Activator returns Object; assigning it to Tag relies on late-bound conversion,
                ' and it throws if TagType has no matching constructor.
                T = Activator.CreateInstance(TagType, Args)
            End If
            ' The tag is cached only after its constructor returns. Because constructors call
            ' NewTag themselves (Obje loads Hlmt, which loads Mode), inner tags enter the cache
            ' before the outer one.
            AddTag(T)
            Return T
        Else
            Return Replacement(nTag)
        End If
    End Function

    ''' <summary>
    ''' True when no cache entry has this index; an empty (Nothing) cache means anything can load.
    ''' </summary>
    Private Function CanLoad(ByVal nTag As Integer) As Boolean
        If IsNothing(TagsLoaded) Then Return True
        For i As Integer = 0 To TagsLoaded.Length - 1
            If TagsLoaded(i).Number = nTag Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Called only after CanLoad found a match, so TagsLoaded is non-empty here and the first entry
    ''' with the index is returned.
    ''' </summary>
    Private Function Replacement(ByVal nTag As Integer) As Tag
        For i As Integer = 0 To TagsLoaded.Length - 1
            If nTag = TagsLoaded(i).Number Then Return TagsLoaded(i).Tag
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Validates a count/pointer pair before an array is sized from it. A zero count returns 0
    ''' before any check, so its offset is never tested. Otherwise it throws if any value is
    ''' negative or if the last entry would end past the stream. Example: count 3, offset 1000, size
    ''' 40 ends at 1120, which must not exceed Stream.Length. The product is computed in Long so
    ''' large counts cannot overflow Integer.
    ''' </summary>
    Private Function CheckedCount(ByVal Stream As IO.Stream, ByVal Count As Integer, ByVal Offset As Long, ByVal Size As Long) As Integer
        If Count = 0 Then Return 0
        If Count < 0 OrElse Offset < 0 OrElse Size < 0 OrElse Offset + CLng(Count) * Size > Stream.Length Then
            Throw New IO.InvalidDataException("Reflexive count exceeds the map data.")
        End If
        Return Count
    End Function

    ''' <summary>
    ''' Scenario tag. Each ScenarioItem pairs a palette of object types with placed instances: an
    ''' instance's Index selects a palette slot, and its Name selects an ObjectNames entry (negative
    ''' means none).
    ''' </summary>
    Public Class [Scnr]
        Inherits Tag

        ''' <summary>
        ''' Types is the palette and Objects are the placements. Render, tree and combo code index
        ''' Types by each instance's Index.
        ''' </summary>
        Private Structure ScenarioItem
            Dim Types() As Obje
            Dim Objects() As Euler

            ''' <summary>
            ''' Offset locates the reflexive inside the scenario meta, Size is the entry stride, and
            ''' Deep is where the tag ID sits within each entry.
            ''' </summary>
            Sub GetTypes(ByVal Offset As Integer, ByVal Size As Integer, ByVal Deep As Integer)
                Types = GetPalette(Map.BR, Size, Offset, Deep)
            End Sub

            ''' <summary>
            ''' An unrecognised Format returns without reading. After a read, every instance is
            ''' stamped with its Format so that Write and the renderers pick the matching angle
            ''' layout.
            ''' </summary>
            Sub GetInstances(ByVal Format As Euler.ItemType, ByVal Offset As Integer, ByVal Size As Integer, ByVal Deep As Integer)
                Select Case Format
                    Case Euler.ItemType.Euler
                        Objects = GetEulers(Map.BR, Size, Offset, Deep)
                    Case Euler.ItemType.Radian
                        Objects = GetRadians(Map.BR, Size, Offset, Deep)
                    Case Else
                        Exit Sub
                End Select
                For i As Integer = 0 To Objects.Length - 1
                    Objects(i).Type = Format
                Next
            End Sub

            ''' <summary>
            ''' Reads the reflexive from the first tag of type "scnr" in Map.Tags, not from the
            ''' Scnr's own TagIndex. Each entry holds two Int16 values (palette index, name index)
            ''' at its start and six singles at Deep. Both start offsets are stored for later
            ''' writing. Example: TagOffset 5000, size 92, deep 8, i = 2 gives IndexOffset 5184 and
            ''' PositioningOffset 5192.
            ''' </summary>
            Function GetEulers(ByRef BR As IO.BinaryReader, ByVal size As Integer, ByVal location As Integer, ByVal deep As Integer) As Euler()
                Dim TagCount As Integer = 0
                Dim TagOffset As Long = 0
                Dim Result() As Euler = Nothing
                For i As Integer = 0 To Map.TagCount - 1
                    If Map.Tags(i).TagType = "scnr" Then
                        BR.BaseStream.Seek(Map.Tags(i).MetaOffset + location, IO.SeekOrigin.Begin)
                        TagCount = BR.ReadInt32
                        ' Stored pointers are memory addresses; subtracting MapMagic turns them
                        ' into file offsets.
                        TagOffset = BR.ReadInt32 - Map.MapMagic
                        TagCount = CheckedCount(BR.BaseStream, TagCount, TagOffset, size)
                        ' A validated count of 0 gives ReDim Result(-1), an empty array, so the
                        ' read loop below does not run.
                        ReDim Result(TagCount - 1)
                        Exit For
                    End If
                Next

                For i As Integer = 0 To TagCount - 1
                    BR.BaseStream.Seek(TagOffset + size * i, IO.SeekOrigin.Begin)
                    Result(i).IndexOffset = BR.BaseStream.Position
                    Result(i).Index = BR.ReadInt16
                    Result(i).Name = BR.ReadInt16

                    BR.BaseStream.Seek(TagOffset + deep + size * i, IO.SeekOrigin.Begin)

                    Result(i).PositioningOffset = BR.BaseStream.Position
                    Result(i).X = BR.ReadSingle()
                    Result(i).Y = BR.ReadSingle()
                    Result(i).Z = BR.ReadSingle()
                    Result(i).Yaw = BR.ReadSingle()
                    Result(i).Pitch = BR.ReadSingle()
                    Result(i).Roll = BR.ReadSingle()
                Next
                Return Result
            End Function

            ''' <summary>
            ''' Same entry layout as GetEulers, except that XYZ is followed by a single Direction
            ''' value instead of three angles.
            ''' </summary>
            Function GetRadians(ByRef BR As IO.BinaryReader, ByVal size As Integer, ByVal location As Integer, ByVal deep As Integer) As Euler()
                Dim TagCount As Integer = 0
                Dim TagOffset As Long = 0
                Dim Result() As Euler = Nothing
                For i As Integer = 0 To Map.TagCount - 1
                    If Map.Tags(i).TagType = "scnr" Then
                        BR.BaseStream.Seek(Map.Tags(i).MetaOffset + location, IO.SeekOrigin.Begin)
                        TagCount = BR.ReadInt32
                        TagOffset = BR.ReadInt32 - Map.MapMagic
                        TagCount = CheckedCount(BR.BaseStream, TagCount, TagOffset, size)
                        ReDim Result(TagCount - 1)
                        Exit For
                    End If
                Next

                For i As Integer = 0 To TagCount - 1
                    BR.BaseStream.Seek(TagOffset + size * i, IO.SeekOrigin.Begin)
                    Result(i).IndexOffset = BR.BaseStream.Position
                    Result(i).Index = BR.ReadInt16
                    Result(i).Name = BR.ReadInt16

                    BR.BaseStream.Seek(TagOffset + deep + size * i, IO.SeekOrigin.Begin)

                    Result(i).PositioningOffset = BR.BaseStream.Position
                    Result(i).X = BR.ReadSingle
                    Result(i).Y = BR.ReadSingle
                    Result(i).Z = BR.ReadSingle
                    Result(i).Direction = BR.ReadSingle()
                Next
                Return Result
            End Function

            ''' <summary>
            ''' Each palette entry holds a tag ID at Deep. The ID is resolved to an index with
            ''' Map.LocateByID and loaded through the shared cache, and unresolvable IDs leave
            ''' Nothing in the slot. The ID is read through Map.BR, the same reader GetTypes passes
            ''' in.
            ''' </summary>
            Function GetPalette(ByRef BR As IO.BinaryReader, ByVal size As Integer, ByVal location As Integer, ByVal deep As Integer) As Obje()
                Dim TagCount As Integer = 0
                Dim TagOffset As Long = 0
                Dim Result() As Obje = Nothing
                For i As Integer = 0 To Map.TagCount - 1
                    If Map.Tags(i).TagType = "scnr" Then
                        BR.BaseStream.Seek(Map.Tags(i).MetaOffset + location, IO.SeekOrigin.Begin)
                        TagCount = BR.ReadInt32
                        TagOffset = BR.ReadInt32 - Map.MapMagic
                        TagCount = CheckedCount(BR.BaseStream, TagCount, TagOffset, size)
                        ReDim Result(TagCount - 1)
                        Exit For
                    End If
                Next

                For i As Integer = 0 To TagCount - 1
                    ' The stream is re-sought on every pass because building the tag in NewTag
                    ' moves the reader to other parts of the file.
                    BR.BaseStream.Seek(TagOffset + deep + size * i, IO.SeekOrigin.Begin)
                    Result(i) = NewTag(Map.LocateByID(Map.BR.ReadInt32), GetType(Obje))
                Next
                Return Result
            End Function
        End Structure

        ''' <summary>
        ''' Stored in TreeNode.Tag. ParentIndex is the slot in the owning Objects or Collections
        ''' array, and Location is a separate copy, so edits to it reach the scenario only through
        ''' SetLocations.
        ''' </summary>
        Public Structure HierarchyItem
            Enum ItemClass
                [Object]
                Collection
                Spawn
            End Enum
            Dim Tag As Tag
            Dim Name As String
            Dim [Class] As ItemClass
            Dim Location As Euler
            Dim ParentIndex As Integer

            ''' <summary>
            ''' The field order must mirror the read layout. Only Object items own an index and name
            ''' to write. Euler locations write X, Y, Z and three angles, Radian ones X, Y, Z and one
            ''' Direction value.
            ''' </summary>
            Sub Write()
                ' Collection locations come from ScenarioCollection.Read, which records no
                ' IndexOffset, so writing index and name for them would seek to offset zero.
                If [Class] = ItemClass.Object Then
                    Map.BW.BaseStream.Seek(Location.IndexOffset, IO.SeekOrigin.Begin)
                    Map.BW.Write(Location.Index)
                    Map.BW.Write(Location.Name)
                End If
                Map.BW.BaseStream.Seek(Location.PositioningOffset, IO.SeekOrigin.Begin)
                Map.BW.Write(Location.X)
                Map.BW.Write(Location.Y)
                Map.BW.Write(Location.Z)
                If Location.Type = Euler.ItemType.Euler Then
                    Map.BW.Write(Location.Yaw)
                    Map.BW.Write(Location.Pitch)
                    Map.BW.Write(Location.Roll)
                Else
                    Map.BW.Write(Location.Direction)
                End If
            End Sub
        End Structure

        ''' <summary>
        ''' One Sbsp per map BSP; Render indexes it by BspIndex.
        ''' </summary>
        Public Structures() As [Sbsp]
        ''' <summary>
        ''' Indexed by an instance's Name field. An entry whose first character is zero stays
        ''' Nothing.
        ''' </summary>
        Public ObjectNames() As String

        ''' <summary>
        ''' Reads one entry of the collection reflexive: six Euler singles at +64 and the collection
        ''' tag ID at +92. Read expects the entry's absolute file offset.
        ''' </summary>
        Private Structure ScenarioCollection
            Dim Location As Euler
            Dim Collection As Itmc

            Sub Read(ByVal Offset As Integer)
                Map.BR.BaseStream.Seek(Offset + 64, IO.SeekOrigin.Begin)
                Location.PositioningOffset = Map.BR.BaseStream.Position
                Location.Type = Euler.ItemType.Euler
                Location.X = Map.BR.ReadSingle
                Location.Y = Map.BR.ReadSingle
                Location.Z = Map.BR.ReadSingle
                Location.Yaw = Map.BR.ReadSingle
                Location.Pitch = Map.BR.ReadSingle
                Location.Roll = Map.BR.ReadSingle
                Map.BR.BaseStream.Seek(Offset + 92, IO.SeekOrigin.Begin)
                ' Itmc is not in NewTag's explicit list, so it is built through Activator using
                ' its integer constructor.
                Collection = NewTag(Map.LocateByID(Map.BR.ReadInt32), GetType([Itmc]))
            End Sub
        End Structure

        Private Machines As ScenarioItem
        Private Scenery As ScenarioItem
        Private Obstacles As ScenarioItem
        Private Weapons As ScenarioItem
        Private Equipment As ScenarioItem
        Private Controls As ScenarioItem
        Private Lights As ScenarioItem
        Private Bipeds As ScenarioItem
        Private Vehicles As ScenarioItem

        Private Collections() As ScenarioCollection

        ''' <summary>
        ''' Every drawn object overwrites Device.Transform.World. The saved matrix is restored
        ''' before the BSP is drawn so that the level geometry uses the caller's world transform.
        ''' BspIndex must lie between 0 and Map.BspCount - 1.
        ''' </summary>
        Public Overloads Sub Render(ByVal BspIndex As Integer, Optional ByVal SkyIndex As Integer = 0)
            Dim SavedWorld As Matrix = Device.Transform.World
            RenderItem(Machines, Device)
            RenderItem(Scenery, Device)
            RenderItem(Controls, Device)
            RenderItem(Lights, Device)
            RenderItem(Obstacles, Device)
            RenderItem(Bipeds, Device)
            RenderItem(Vehicles, Device)
            RenderItem(Equipment, Device)
            RenderItem(Weapons, Device)
            RenderCollections()
            Device.Transform.World = SavedWorld
            If Not IsNothing(Structures) Then Structures(BspIndex).Render()
        End Sub

        ''' <summary>
        ''' Clears the tree and rebuilds the fixed group layout, keeping each group node in its nod
        ''' field. Per-object nodes go only under the nine object groups and Collections, while the
        ''' AI, Sound Scenery and Player Spawns nodes stay empty. The tree is then kept in
        ''' Hierarchy.
        ''' </summary>
        Public Sub GetHierarchy(ByRef Tree As TreeView)
            Tree.Nodes.Clear()
            nodObjects = Tree.Nodes.Add("Objects")
            nodMultiplayer = Tree.Nodes.Add("Multiplayer")
            nodAI = Tree.Nodes.Add("AI")
            nodDevices = nodObjects.Nodes.Add("Devices")
            nodItems = nodObjects.Nodes.Add("Items")
            nodUnits = nodObjects.Nodes.Add("Units")
            nodLights = nodObjects.Nodes.Add("Lights")
            nodObstacles = nodObjects.Nodes.Add("Obstacles")
            nodScenery = nodObjects.Nodes.Add("Scenery")
            nodSoundScenery = nodObjects.Nodes.Add("Sound Scenery")
            nodMachines = nodDevices.Nodes.Add("Machines")
            nodControls = nodDevices.Nodes.Add("Controls")
            nodEquipment = nodItems.Nodes.Add("Equipment")
            nodWeapons = nodItems.Nodes.Add("Weapons")
            nodBipeds = nodUnits.Nodes.Add("Bipeds")
            nodVehicles = nodUnits.Nodes.Add("Vehicles")
            nodCollections = nodMultiplayer.Nodes.Add("Collections")
            nodSpawns = nodMultiplayer.Nodes.Add("Player Spawns")
            FillNode(nodObstacles, Obstacles)
            FillNode(nodScenery, Scenery)
            FillNode(nodLights, Lights)
            FillNode(nodEquipment, Equipment)
            FillNode(nodWeapons, Weapons)
            FillNode(nodBipeds, Bipeds)
            FillNode(nodVehicles, Vehicles)
            FillNode(nodMachines, Machines)
            FillNode(nodControls, Controls)
            FillNode(nodCollections, Collections)
            Hierarchy = Tree
        End Sub

        ''' <summary>
        ''' Copies an edited location back into the in-memory instance array chosen by the
        ''' four-character type code of the item's tag, at slot ParentIndex. It does not write to
        ''' the file; HierarchyItem.Write does that. h.Tag must be set, because items listed as Null
        ''' have none. Type codes outside the nine listed change nothing.
        ''' </summary>
        Public Sub SetLocations(ByRef h As HierarchyItem)
            Select Case Map.Tags(h.Tag.TagIndex).TagType
                Case "scen"
                    Scenery.Objects(h.ParentIndex) = h.Location
                Case "mach"
                    Machines.Objects(h.ParentIndex) = h.Location
                Case "bloc"
                    Obstacles.Objects(h.ParentIndex) = h.Location
                Case "ligh"
                    Lights.Objects(h.ParentIndex) = h.Location
                Case "ctrl"
                    Controls.Objects(h.ParentIndex) = h.Location
                Case "vehi"
                    Vehicles.Objects(h.ParentIndex) = h.Location
                Case "eqip"
                    Equipment.Objects(h.ParentIndex) = h.Location
                Case "weap"
                    Weapons.Objects(h.ParentIndex) = h.Location
                Case "bipd"
                    Bipeds.Objects(h.ParentIndex) = h.Location
            End Select
        End Sub

        ''' <summary>
        ''' Unknown type codes leave the combo box unchanged.
        ''' </summary>
        Public Sub FillCombo(ByRef cmb As ComboBox, ByVal Type As String)
            Select Case Type
                Case "scen"
                    FillCombo(cmb, Scenery)
                Case "mach"
                    FillCombo(cmb, Machines)
                Case "bloc"
                    FillCombo(cmb, Obstacles)
                Case "ligh"
                    FillCombo(cmb, Lights)
                Case "ctrl"
                    FillCombo(cmb, Controls)
                Case "vehi"
                    FillCombo(cmb, Vehicles)
                Case "eqip"
                    FillCombo(cmb, Equipment)
                Case "weap"
                    FillCombo(cmb, Weapons)
                Case "bipd"
                    FillCombo(cmb, Bipeds)
            End Select
        End Sub

        ''' <summary>
        ''' Adds "i. filename" for each non-empty palette slot, taking the file name after the last
        ''' backslash. Empty slots are skipped but the numbering keeps the palette index, so the
        ''' number shown equals the Index value an instance stores. Types must not be Nothing.
        ''' </summary>
        Private Sub FillCombo(ByRef cmb As ComboBox, ByRef Items As ScenarioItem)
            For i As Integer = 0 To Items.Types.Length - 1
                If Not IsNothing(Items.Types(i)) Then
                    cmb.Items.Add(i.ToString & ". " & Map.Tags(Items.Types(i).TagIndex).Filename.Substring(Map.Tags(Items.Types(i).TagIndex).Filename.LastIndexOf("\") + 1))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Node text is the object name when Name &gt;= 0, then a space and the palette file's last
        ''' path part, or "Null" when Index is negative or the slot is empty. Example: Name -1,
        ''' Index 2, file "a\b\c" gives " c", and Name 0 naming "door" with an empty slot gives
        ''' "door Null".
        ''' </summary>
        Private Sub FillNode(ByRef Node As TreeNode, ByRef Items As ScenarioItem)
            For i As Integer = 0 To Items.Objects.Length - 1
                Dim tNode As New TreeNode
                Dim I_Item As New HierarchyItem
                I_Item.Class = HierarchyItem.ItemClass.Object
                I_Item.Location = Items.Objects(i)
                I_Item.ParentIndex = i
                If Items.Objects(i).Name < 0 Then
                    I_Item.Name = ""
                    If Items.Objects(i).Index >= 0 Then
                        If IsNothing(Items.Types(Items.Objects(i).Index)) Then
                            I_Item.Tag = Nothing
                            tNode.Text = " Null"
                        Else
                            I_Item.Tag = Items.Types(Items.Objects(i).Index)
                            tNode.Text = " " & Map.Tags(Items.Types(Items.Objects(i).Index).TagIndex).Filename.Substring(Map.Tags(Items.Types(Items.Objects(i).Index).TagIndex).Filename.LastIndexOf("\") + 1)
                        End If
                    Else
                        I_Item.Tag = Nothing
                        tNode.Text = " Null"
                    End If
                Else

                    I_Item.Name = ObjectNames(Items.Objects(i).Name)
                    If Items.Objects(i).Index >= 0 Then
                        If IsNothing(Items.Types(Items.Objects(i).Index)) Then
                            I_Item.Tag = Nothing
                            tNode.Text = ObjectNames(Items.Objects(i).Name) & " Null"
                        Else
                            I_Item.Tag = Items.Types(Items.Objects(i).Index)
                            tNode.Text = ObjectNames(Items.Objects(i).Name) & " " & Map.Tags(Items.Types(Items.Objects(i).Index).TagIndex).Filename.Substring(Map.Tags(Items.Types(Items.Objects(i).Index).TagIndex).Filename.LastIndexOf("\") + 1)
                        End If
                    Else
                        I_Item.Tag = Nothing
                        tNode.Text = ObjectNames(Items.Objects(i).Name) & " Null"
                    End If
                End If
                tNode.Tag = I_Item
                Node.Nodes.Add(tNode)
            Next
        End Sub

        ''' <summary>
        ''' Marks items as Collection so that Write skips the index and name fields, which
        ''' collections do not record.
        ''' </summary>
        Private Sub FillNode(ByRef Node As TreeNode, ByRef Items() As ScenarioCollection)
            For i As Integer = 0 To Items.Length - 1
                Dim tNode As New TreeNode
                Dim I_Item As New HierarchyItem
                I_Item.Class = HierarchyItem.ItemClass.Collection
                I_Item.Location = Items(i).Location
                I_Item.ParentIndex = i
                I_Item.Name = ""
                If IsNothing(Items(i).Collection) Then
                    I_Item.Tag = Nothing
                    tNode.Text = "Null"
                Else
                    I_Item.Tag = Items(i).Collection
                    tNode.Text = Map.Tags(Items(i).Collection.TagIndex).Filename.Substring(Map.Tags(Items(i).Collection.TagIndex).Filename.LastIndexOf("\") + 1)
                End If
                tNode.Tag = I_Item
                Node.Nodes.Add(tNode)
            Next
        End Sub

        ''' <summary>
        ''' Instances are skipped when any link is missing: a negative index, an empty palette slot,
        ''' no Hlmt, or no model. Euler instances pass their stored Pitch, Roll and Yaw to
        ''' RotationYawPitchRoll's yaw, pitch and roll parameters in that order, while Radian ones
        ''' rotate about Z by Direction. Rotation is multiplied before translation, so objects turn
        ''' about their own origin.
        ''' </summary>
        Private Sub RenderItem(ByRef Item As ScenarioItem, ByRef Device As Device)
            If Not IsNothing(Item.Objects) Then
                For i As Integer = 0 To Item.Objects.Length - 1
                    If Not IsNothing(Item.Types) Then
                        If Item.Objects(i).Index >= 0 Then
                            If Not IsNothing(Item.Types(Item.Objects(i).Index)) Then
                                If Not IsNothing(Item.Types(Item.Objects(i).Index).Properties) Then
                                    If Not IsNothing(Item.Types(Item.Objects(i).Index).Properties.Model) Then
                                        If Item.Objects(i).Type = Euler.ItemType.Euler Then Device.Transform.World = Matrix.Multiply(Matrix.RotationYawPitchRoll(Item.Objects(i).Pitch, Item.Objects(i).Roll, Item.Objects(i).Yaw), Matrix.Translation(Item.Objects(i).X, Item.Objects(i).Y, Item.Objects(i).Z))
                                        If Item.Objects(i).Type = Euler.ItemType.Radian Then Device.Transform.World = Matrix.Multiply(Matrix.RotationZ(Item.Objects(i).Direction), Matrix.Translation(Item.Objects(i).X, Item.Objects(i).Y, Item.Objects(i).Z))
                                        Item.Types(Item.Objects(i).Index).Properties.Render()
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Uses the same transform rules as RenderItem. Collections is always sized by the
        ''' constructor, so it is empty rather than Nothing after loading.
        ''' </summary>
        Private Sub RenderCollections()
            For i As Integer = 0 To Collections.Length - 1
                If Collections(i).Location.Type = Euler.ItemType.Euler Then Device.Transform.World = Matrix.Multiply(Matrix.RotationYawPitchRoll(Collections(i).Location.Pitch, Collections(i).Location.Roll, Collections(i).Location.Yaw), Matrix.Translation(Collections(i).Location.X, Collections(i).Location.Y, Collections(i).Location.Z))
                If Collections(i).Location.Type = Euler.ItemType.Radian Then Device.Transform.World = Matrix.Multiply(Matrix.RotationZ(Collections(i).Location.Direction), Matrix.Translation(Collections(i).Location.X, Collections(i).Location.Y, Collections(i).Location.Z))
                ' Itmc.Render draws the first permutation alone.
                If Not IsNothing(Collections(i).Collection) Then Collections(i).Collection.Render()
            Next
        End Sub

        ''' <summary>
        ''' Globals.Device is set first because the Mode and Sbsp constructors used during loading
        ''' take the shared Device. Palette calls use stride 40 with the ID at +4, and instance
        ''' calls read from their reflexive at the given stride with positions at +8. For example,
        ''' Scenery instances read entries of 92 bytes from the reflexive at meta+80. DoEvents keeps
        ''' the window responsive between long reads.
        ''' </summary>
        Public Sub New(ByVal iTag As Integer, ByRef Device As Device)
            TagIndex = iTag
            Globals.Device = Device
            ' Get type palettes
            Scenery.GetTypes(88, 40, 4)
            Machines.GetTypes(176, 40, 4)
            Controls.GetTypes(192, 40, 4)
            Lights.GetTypes(240, 40, 4)
            Obstacles.GetTypes(816, 40, 4)
            Bipeds.GetTypes(104, 40, 4)
            Vehicles.GetTypes(120, 40, 4)
            Equipment.GetTypes(136, 40, 4)
            Weapons.GetTypes(152, 40, 4)
            Application.DoEvents()

            ' Locate Objects
            Scenery.GetInstances(Euler.ItemType.Euler, 80, 92, 8)
            Machines.GetInstances(Euler.ItemType.Euler, 168, 72, 8)
            Controls.GetInstances(Euler.ItemType.Euler, 184, 68, 8)
            Lights.GetInstances(Euler.ItemType.Euler, 232, 108, 8)
            Obstacles.GetInstances(Euler.ItemType.Euler, 808, 76, 8)
            Bipeds.GetInstances(Euler.ItemType.Euler, 96, 84, 8)
            Vehicles.GetInstances(Euler.ItemType.Euler, 112, 84, 8)
            Equipment.GetInstances(Euler.ItemType.Euler, 128, 56, 8)
            Weapons.GetInstances(Euler.ItemType.Euler, 144, 84, 8)
            Application.DoEvents()

            'Load BSPs
            ReDim Structures(Map.BspCount - 1)
            For i As Integer = 0 To Structures.Length - 1
                Structures(i) = NewTag(Map.Bsp(i).Tag, GetType(Sbsp))
                Application.DoEvents()
            Next

            ' Get object names
            Dim r0 As New HaloMapStruct.Reflexive
            ' Name entries are 36 bytes apart and hold zero-terminated characters from the entry
            ' start. Characters are appended to a string that starts as Nothing.
            r0.Location = 72
            r0.Size = 36
            Map.BR.BaseStream.Seek(Map.Tags(TagIndex).MetaOffset + r0.Location, IO.SeekOrigin.Begin)
            r0.Count = Map.BR.ReadInt32
            r0.Offset = Map.BR.ReadInt32 - Map.MapMagic
            r0.Count = CheckedCount(Map.BR.BaseStream, r0.Count, r0.Offset, r0.Size)
            ReDim ObjectNames(r0.Count - 1)
            For i As Integer = 0 To ObjectNames.Length - 1
                Map.BR.BaseStream.Seek(r0.Offset + i * r0.Size, IO.SeekOrigin.Begin)
                Dim c As Char
                Do
                    c = Map.BR.ReadChar
                    If c = ChrW(0) Then Exit Do
                    ObjectNames(i) += c
                Loop
            Next
            Application.DoEvents()

            ' Get collections
            Dim r As New HaloMapStruct.Reflexive
            ' Collection entries are 144 bytes apart, and each starts at its own absolute offset,
            ' which is passed to Read.
            r.Location = 288
            r.Size = 144
            Map.BR.BaseStream.Seek(Map.Tags(TagIndex).MetaOffset + r.Location, IO.SeekOrigin.Begin)
            r.Count = Map.BR.ReadInt32
            r.Offset = Map.BR.ReadInt32 - Map.MapMagic
            r.Count = CheckedCount(Map.BR.BaseStream, r.Count, r.Offset, r.Size)
            ReDim Collections(r.Count - 1)
            For i As Integer = 0 To Collections.Length - 1
                Collections(i).Read(r.Offset + i * r.Size)
                Application.DoEvents()
            Next

        End Sub

    End Class

    ''' <summary>
    ''' Reads four bounding singles from meta+4 and a model-holder tag ID from meta+56. The ID is
    ''' resolved and loaded as an Hlmt through the cache, so objects sharing a model share one Hlmt.
    ''' A negative index leaves all fields at their defaults.
    ''' </summary>
    Public Class Obje
        Inherits Tag

        Public Properties As [Hlmt]
        Public BoundingRadius As Single
        Public BoundingOffsetX As Single
        Public BoundingOffsetY As Single
        Public BoundingOffsetZ As Single

        Public Sub New(ByVal iTag As Integer)
            TagIndex = iTag
            If TagIndex < 0 Then Exit Sub
            Map.BR.BaseStream.Seek(Map.Tags(TagIndex).MetaOffset + 4, IO.SeekOrigin.Begin)
            BoundingRadius = Map.BR.ReadSingle()
            BoundingOffsetX = Map.BR.ReadSingle()
            BoundingOffsetY = Map.BR.ReadSingle()
            BoundingOffsetZ = Map.BR.ReadSingle()

            Map.BR.BaseStream.Seek(Map.Tags(TagIndex).MetaOffset + 56, IO.SeekOrigin.Begin)
            Dim PropertiesTag As Integer = Map.LocateByID(Map.BR.ReadInt32)
            If PropertiesTag >= 0 Then Properties = NewTag(PropertiesTag, GetType(Hlmt))
        End Sub

        Public Sub Render()
            If Not IsNothing(Properties) Then Properties.Render()
        End Sub

    End Class

    ''' <summary>
    ''' Follows the tag ID at meta+4 to a Mode tag loaded through the cache. Model stays Nothing
    ''' when the ID cannot be resolved, and Render then draws nothing.
    ''' </summary>
    Public Class Hlmt
        Inherits Tag
        Public Model As [Mode]

        Public Sub New(ByRef iTag As Integer)
            TagIndex = iTag
            If TagIndex >= 0 Then
                Map.BR.BaseStream.Seek(Map.Tags(iTag).MetaOffset + 4, IO.SeekOrigin.Begin)
                Dim ModeTag As Integer = Map.LocateByID(Map.BR.ReadInt32())
                If ModeTag >= 0 Then [Model] = NewTag(ModeTag, GetType(Mode))
            End If
        End Sub

        Public Sub Render()
            If Not IsNothing(Model) Then Model.Render()
        End Sub
    End Class

    ''' <summary>
    ''' NewTag never passes a negative index, so cached instances always have a Mesh. Only meshes
    ''' reporting Local get Direct3D resources, and only those are drawn, at the SuperHigh level of
    ''' detail.
    ''' </summary>
    Public Class [Mode]
        Inherits Tag

        Public Mesh As [Model]
        Public Sub New(ByVal iTag As Integer)
            TagIndex = iTag
            If TagIndex >= 0 Then
                Mesh = New [Model](TagIndex)
                If Mesh.Local Then Mesh.InitDX(Device)
            End If
        End Sub

        Public Sub Render()
            If Mesh.Local Then Mesh.Render(Device, Model.LOD_Class.SuperHigh, False)
        End Sub
    End Class

    ''' <summary>
    ''' Same layout as Hlmt, with the Mode ID at meta+4. Render assumes that ID resolved, because
    ''' Model is used without a null check.
    ''' </summary>
    Public Class Sky
        Inherits Tag
        Public Model As [Mode]

        Public Sub New(ByRef iTag As Integer)
            TagIndex = iTag
            If TagIndex >= 0 Then
                Map.BR.BaseStream.Seek(Map.Tags(iTag).MetaOffset + 4, IO.SeekOrigin.Begin)
                Dim ModeTag As Integer = Map.LocateByID(Map.BR.ReadInt32())
                If ModeTag >= 0 Then [Model] = NewTag(ModeTag, GetType(Mode))
            End If
        End Sub

        Public Sub Render()
            Model.Render()
        End Sub
    End Class

    ''' <summary>
    ''' Builds the BSP geometry with the shared Device and draws it using the global FillMode.
    ''' </summary>
    Public Class Sbsp
        Inherits Tag

        Public Mesh As BinaryStatePartition
        Public Sub New(ByVal iTag As Integer)
            TagIndex = iTag
            Mesh = New BinaryStatePartition(TagIndex, Device)
        End Sub

        Public Sub Render()
            Mesh.Render(Device, FillMode)
        End Sub

    End Class

    ''' <summary>
    ''' The header at the start of the meta holds a count, a pointer and a spawn time; a stored
    ''' spawn time of 0 becomes 30. Permutation entries are 16 bytes: a weight at +0, four skipped
    ''' bytes, and the object tag ID at +8. SpawnTime is read before validation because it follows
    ''' the pointer directly.
    ''' </summary>
    Public Class Itmc
        Inherits Tag

        Private Structure Permutation
            Dim [Object] As Obje
            Dim Weight As Single
            Dim Offset As Integer
        End Structure

        Public SpawnTime As Single
        Private Objects() As Permutation
        Public Sub New(ByVal iTag As Integer)
            Dim rep As New HaloMapStruct.Reflexive
            TagIndex = iTag
            rep.Size = 16
            Map.BR.BaseStream.Seek(Map.Tags(TagIndex).MetaOffset, IO.SeekOrigin.Begin)
            rep.Count = Map.BR.ReadInt32
            rep.Offset = Map.BR.ReadInt32 - Map.MapMagic
            SpawnTime = Map.BR.ReadSingle
            If SpawnTime = 0.0F Then SpawnTime = 30.0F
            rep.Count = CheckedCount(Map.BR.BaseStream, rep.Count, rep.Offset, rep.Size)
            ReDim Objects(rep.Count - 1)
            For i As Integer = 0 To Objects.Length - 1
                Map.BR.BaseStream.Seek(rep.Offset + i * rep.Size, IO.SeekOrigin.Begin)
                ' The entry start is kept so the Items setter can rewrite the ID at Offset + 8.
                Objects(i).Offset = Map.BR.BaseStream.Position
                Objects(i).Weight = Map.BR.ReadSingle
                Map.BR.BaseStream.Position += 4
                Objects(i).Object = NewTag(Map.LocateByID(Map.BR.ReadInt32), GetType(Obje))
            Next
        End Sub

        Public Sub Render(Optional ByVal PermutationIndex As Integer = 0)
            ' Indexes at or past the end draw nothing, as do permutations whose object did not
            ' resolve.
            If PermutationIndex < Objects.Length AndAlso Not IsNothing(Objects(PermutationIndex).Object) Then Objects(PermutationIndex).Object.Render()
        End Sub

        ''' <summary>
        ''' Setting replaces the permutation in memory and writes the new tag's Identifier into the
        ''' same +8 slot the ID was read from. The value must not be Nothing and its TagIndex must
        ''' be a valid Map.Tags index.
        ''' </summary>
        Default Public Property Items(ByVal Index As Integer) As Obje
            Get
                Return Objects(Index).Object
            End Get
            Set(ByVal value As Obje)
                Objects(Index).Object = value
                Map.BW.BaseStream.Seek(Objects(Index).Offset + 8, IO.SeekOrigin.Begin)
                Map.BW.Write(Map.Tags(value.TagIndex).Identifier)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' TagIndex is an index into Map.Tags and is also the key NewTag caches by.
    ''' </summary>
    Public MustInherit Class Tag
        Public TagIndex As Integer
    End Class

End Module
