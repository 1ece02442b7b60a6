''' <summary>
''' Loads one map tag's meshes and shader textures through the shared map reader, and draws them
''' with Direct3D. The constructor first reads the mesh table. It builds each MeshHeader with its
''' GPU buffers, then reads the shader table. For each distinct shader name it loads up to three
''' bitmaps, using streams on the current map and three map files from the same directory. A shader
''' whose name repeats an earlier one is collapsed onto that earlier slot: sub-meshes using it are
''' redirected there, so Render can index Shaders directly by each sub-mesh's ShaderIndex. Render
''' passes the device and the shader array to every mesh in turn.
''' </summary>
Public Class BinaryStatePartition
    Public Meshes() As MeshHeader
    Public Shaders() As XapienC.Shaders.ShaderStruct

    Public Sub New(ByVal TagNumber As Integer, ByRef Device As Microsoft.DirectX.Direct3D.Device)
        Dim BR As IO.BinaryReader = Map.BR
        Dim Offset, HeaderOffset, DataOffset As Long
        Dim MagicOffset As Long
        Dim MeshCount, ShaderCount As Integer
        Dim ShaderTagNum As Integer
        ' Stays 0 when no Bsp entry matches this tag, so the pointers below are then plain offsets
        ' from the header; if several entries match, the last one wins.
        MagicOffset = 0

        HeaderOffset = Map.Tags(TagNumber).MetaOffset

        For S As Integer = 0 To Map.BspCount - 1
            If Map.Bsp(S).Tag = TagNumber Then
                MagicOffset = Map.Bsp(S).Magic
            End If
        Next
        ' The mesh count sits at header + 0xAC, and the mesh table pointer follows it directly,
        ' which is why the next reads need no seek.
        BR.BaseStream.Seek(HeaderOffset + &HAC, IO.SeekOrigin.Begin)
        MeshCount = BR.ReadInt32()
        ' Each mesh header takes 0xB0 bytes, so a count whose table could not fit in the file is
        ' rejected before the array is allocated; a count of 0 gives an empty array and no meshes.
        If CLng(MeshCount) * &HB0 > BR.BaseStream.Length Then
            Throw New IO.EndOfStreamException
        End If
        ReDim Meshes(0 To MeshCount - 1)
        ' The stored pointer becomes a file position by subtracting the BSP magic and adding the
        ' header offset, e.g. pointer 0x5000, magic 0x4000 and header 0x100 give 0x1100.
        Offset = BR.ReadInt32()         '4 - MeshHeaderPtrOffset
        Offset = Offset - MagicOffset
        Offset += HeaderOffset
        Offset = Globals.Unsigned(CInt(Offset))
        For MeshIndex As Integer = 0 To MeshCount - 1
            ' The position is set explicitly for each mesh because the MeshHeader constructor
            ' moves the shared reader to info blocks and raw data elsewhere in the file.
            BR.BaseStream.Position = Offset + (MeshIndex * &HB0)
            Meshes(MeshIndex) = New MeshHeader(BR, MagicOffset, Map.Tags(TagNumber).MetaOffset)
            ' Buffer creation needs the Indices and Vertices arrays the constructor sized, so
            ' InitDX must follow construction.
            Meshes(MeshIndex).InitDX(Device)
        Next

        ' An absolute seek is required here because loading the meshes left Map.BR at an unrelated
        ' position.
        BR.BaseStream.Seek(HeaderOffset + &HB4, IO.SeekOrigin.Begin)
        ShaderCount = BR.ReadInt32()  '4 - shader count
        ' Shader entries are 32 bytes each, so the same size check as for meshes applies.
        If CLng(ShaderCount) * 32 > BR.BaseStream.Length Then
            Throw New IO.EndOfStreamException
        End If
        ReDim Shaders(0 To ShaderCount - 1)

        DataOffset = BR.ReadInt32() - MagicOffset
        DataOffset = DataOffset + HeaderOffset
        BR.BaseStream.Position = DataOffset

        ' These four streams are opened once and shared by every HaloBitmap.Load call below.
        ' ReadWrite sharing keeps them from being blocked by other open handles to the same files.
        Dim BinaryFile As IO.FileStream = New IO.FileStream(Map.MapFile, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim MapFileMM As IO.FileStream = New IO.FileStream(Map.MapDir & "\" & "mainmenu.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim MapFileSPS As IO.FileStream = New IO.FileStream(Map.MapDir & "\" & "single_player_shared.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim MapFileS As IO.FileStream = New IO.FileStream(Map.MapDir & "\" & "shared.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
        Dim SearchingDone As Boolean = False

        For ShaderIndex As Integer = 0 To ShaderCount - 1
            SearchingDone = False
            ' The shader's tag ID sits at +0xC in its 32-byte entry, and LocateByID turns it into
            ' an index into Map.Tags.
            BR.BaseStream.Seek(DataOffset + (ShaderIndex * 32) + &HC, IO.SeekOrigin.Begin)
            ShaderTagNum = BR.ReadInt32()
            ShaderTagNum = Map.LocateByID(ShaderTagNum)    '4 - tag number for the shader

            Shaders(ShaderIndex).Name = Map.Tags(ShaderTagNum).Filename

            ' Earlier entries are compared by name. For shaders "a", "b", "a", at index 2 the
            ' match S = 0 redirects every sub-mesh ShaderIndex of 2 to 0, and the first earlier
            ' match takes all such sub-meshes.
            For S As Integer = 0 To ShaderIndex - 1
                If Shaders(S).Name = Shaders(ShaderIndex).Name Then
                    SearchingDone = True
                    For T As Integer = 0 To MeshCount - 1
                        ' SubMeshes is only allocated by Load when the mesh has info blocks, so
                        ' meshes without them are skipped to avoid a null array.
                        If Meshes(T).InfoBlockCount > 0 Then
                            For X As Integer = 0 To Meshes(T).SubMeshes.Length - 1
                                If Meshes(T).SubMeshes(X).ShaderIndex = ShaderIndex Then
                                    Meshes(T).SubMeshes(X).ShaderIndex = CShort(S)
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            If Not SearchingDone Then
                Dim BitmapIndex As Integer

                ' A result of -1 clears the slot. A found tag that is not a "bitm" leaves the slot
                ' at its default value, and the same holds for the detail lookups below.
                BitmapIndex = XapienC.Shaders.FindBitmap(ShaderTagNum)
                If Not BitmapIndex = -1 Then
                    If Map.Tags(BitmapIndex).TagType = "bitm" Then
                        Dim BTM As HaloBitmap = New HaloBitmap(Device)
                        ' Each bitmap gets its own HaloBitmap, but all of them read through the
                        ' four streams opened above; only the resulting Direct3D texture is kept.
                        BTM.Load(BitmapIndex, BinaryFile, MapFileMM, MapFileSPS, MapFileS)
                        Me.Shaders(ShaderIndex).Texture = BTM.Texture3D
                        BTM = Nothing
                    End If
                Else
                    Me.Shaders(ShaderIndex).Texture = Nothing
                End If
                BitmapIndex = XapienC.Shaders.FindDetailA(ShaderTagNum)
                If Not BitmapIndex = -1 Then
                    If Map.Tags(BitmapIndex).TagType = "bitm" Then
                        Dim BTM As HaloBitmap = New HaloBitmap(Device)
                        BTM.Load(BitmapIndex, BinaryFile, MapFileMM, MapFileSPS, MapFileS)
                        Me.Shaders(ShaderIndex).DetailA = BTM.Texture3D
                        BTM = Nothing
                    End If
                Else
                    Me.Shaders(ShaderIndex).DetailA = Nothing
                End If
                BitmapIndex = XapienC.Shaders.FindDetailB(ShaderTagNum)
                If Not BitmapIndex = -1 Then
                    If Map.Tags(BitmapIndex).TagType = "bitm" Then
                        Dim BTM As HaloBitmap = New HaloBitmap(Device)
                        BTM.Load(BitmapIndex, BinaryFile, MapFileMM, MapFileSPS, MapFileS)
                        Me.Shaders(ShaderIndex).DetailB = BTM.Texture3D
                        BTM = Nothing
                    End If
                Else
                    Me.Shaders(ShaderIndex).DetailB = Nothing
                End If
            Else
                ' A duplicate slot gets an empty structure; after the redirect above, no sub-mesh
                ' points at it any more.
                Me.Shaders(ShaderIndex) = New XapienC.Shaders.ShaderStruct
            End If

        Next
        ' All four bitmap streams are closed once every shader has been processed.
        BinaryFile.Close()
        BinaryFile = Nothing
        MapFileS.Close()
        MapFileS = Nothing
        MapFileSPS.Close()
        MapFileSPS = Nothing
        MapFileMM.Close()
        MapFileMM = Nothing
    End Sub

    Public Sub Render(ByVal Device As Microsoft.DirectX.Direct3D.Device, ByVal FillMode As RenderMode)
        Try
            ' Exceptions of type DirectXException are written to the console, which also ends the
            ' loop, so later meshes are not drawn in that call.
            For I As Integer = 0 To Me.Meshes.Length - 1
                Me.Meshes(I).Render(Device, Me.Shaders, FillMode)
            Next
        Catch ex As Microsoft.DirectX.DirectXException
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Class
