''' <summary>
''' Reads one mesh header, pulls its raw geometry blocks from the current map or another map file,
''' and turns them into Direct3D vertex and index buffers. The constructor reads the header fields
''' and the info block table, then picks the source file from the top two bits of the raw pointer.
''' It calls Load, which copies each info block's bytes and splits block 0 into sub-meshes. InitDX
''' must run after construction: it decodes blocks 1 to 3 into Indices and Vertices and uploads
''' them. Render then draws each sub-mesh with its shader's texture, optionally overlaying a
''' wireframe of the whole mesh.
''' </summary>
Public Structure MeshHeader
    Public NumVerts As Short
    Public NumIndic As Short
    ''' <summary>
    ''' After construction this is an offset inside the selected source file, with the two selector
    ''' bits removed.
    ''' </summary>
    Public RawHeaderOffset As Long
    Public RawHeaderSize As Integer
    Public RawBlockSize As Integer
    Public RawDataSize As Integer
    ''' <summary>
    ''' Base position that every info block Offset is added to; it is set only when info blocks
    ''' exist.
    ''' </summary>
    Public RelativeOffset As Long
    Public InfoBlockCount As Integer
    Public InfoBlockOffset As Long
    Public InfoBlocks() As InfoBlocks
    Public Raw() As Byte
    ''' <summary>
    ''' Sized to NumIndic * 3 shorts, e.g. NumIndic 100 gives 300 entries, and filled by InitDX.
    ''' </summary>
    Public Indices() As Short
    Public Vertices() As Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured
    Public SubMeshes() As SubMesh
    Public VertexBuffer As Microsoft.DirectX.Direct3D.VertexBuffer
    Public IndexBuffer As Microsoft.DirectX.Direct3D.IndexBuffer


    Public Sub New(ByVal br As IO.BinaryReader, ByVal magic As Long, ByVal offset As Long)
        ' Reading starts at the reader's current position, which the caller sets to the start of
        ' this header.
        NumVerts = br.ReadInt16()
        NumIndic = br.ReadInt16()
        ReDim Vertices(0 To NumVerts - 1)
        ReDim Indices(0 To (NumIndic * 3) - 1)

        With br.BaseStream
            ' Skips 36 bytes between the counts and the raw data fields.
            .Position += 36
            RawHeaderOffset = Unsigned(br.ReadInt32())
            RawBlockSize = br.ReadInt32()
            RawHeaderSize = br.ReadInt32()
            RawDataSize = br.ReadInt32()
            InfoBlockCount = br.ReadInt32()
            ' The info block pointer is translated like the mesh table pointer: minus the magic,
            ' plus the tag's header offset.
            InfoBlockOffset = br.ReadInt32() - magic + offset
        End With

        If InfoBlockCount > 0 Then
            ' Each table entry is 16 bytes, since InfoBlocks.Read skips 8 and reads two Int32
            ' values, so a count that would run past the end of the file is rejected.
            If CLng(InfoBlockCount) * 16 > br.BaseStream.Length - InfoBlockOffset Then
                Throw New IO.EndOfStreamException
            End If
            ReDim InfoBlocks(0 To InfoBlockCount - 1)
            br.BaseStream.Position = InfoBlockOffset
            For i As Integer = 0 To InfoBlockCount - 1
                InfoBlocks(i).Read(br)
            Next

        End If

        Dim RawHeaderBin As IO.FileStream
        Dim RawHeaderReader As IO.BinaryReader
        Dim SourceMap As Byte
        ' The top two bits select the file: 0 is the current reader, and 1 to 3 are the other map
        ' files. For example, &H80001000 >> 30 gives 2, so the data is read from shared.map at
        ' &H1000.
        SourceMap = CByte(RawHeaderOffset >> 30)              'pointer >> 30
        If SourceMap = 0 Then                                'see if shift value = 0
            RawHeaderReader = br
        ElseIf SourceMap = 1 Then
            RawHeaderBin = New IO.FileStream(Map.MapDir + "\" + "mainmenu.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            RawHeaderReader = New IO.BinaryReader(RawHeaderBin)
        ElseIf SourceMap = 2 Then
            RawHeaderBin = New IO.FileStream(Map.MapDir + "\" + "shared.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            RawHeaderReader = New IO.BinaryReader(RawHeaderBin)
        ElseIf SourceMap = 3 Then
            RawHeaderBin = New IO.FileStream(Map.MapDir + "\" + "single_player_shared.map", IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            RawHeaderReader = New IO.BinaryReader(RawHeaderBin)
        End If
        ' Removing the selector bits leaves the offset inside the chosen file, which Load relies
        ' on.
        RawHeaderOffset = RawHeaderOffset - SourceMap * &H40000000L

        Load(RawHeaderReader)

        ' Only streams opened here are closed. With SourceMap 0 the caller's reader stays open,
        ' left at the end of the raw block.
        If SourceMap = 1 Or SourceMap = 2 Or SourceMap = 3 Then
            RawHeaderReader.Close()
            RawHeaderBin.Close()
            RawHeaderReader = Nothing
            RawHeaderBin = Nothing
        End If

    End Sub

    Public Sub Load(ByVal br As IO.BinaryReader)
        If InfoBlockCount > 0 Then
            ' Block offsets are relative to the end of the raw header plus 8 bytes; e.g. header
            ' 0x1000 and size 0x20 give 0x1028, so a block with Offset 0x10 is read at 0x1038.
            RelativeOffset = RawHeaderOffset + RawHeaderSize + 8
            For i As Integer = 0 To InfoBlockCount - 1
                br.BaseStream.Position = RelativeOffset + InfoBlocks(i).Offset
                InfoBlocks(i).Bytes = ReadBlock(br, InfoBlocks(i).Size)
            Next i
            ' Block 0 is split into 72-byte records, e.g. 144 bytes give 2 sub-meshes; each
            ' record's shader index, start and stop are read from bytes 4, 6 and 8.
            ReDim SubMeshes(0 To (InfoBlocks(0).Bytes.Length / 72) - 1)
            Dim SubMeshReader As New IO.BinaryReader(New IO.MemoryStream(InfoBlocks(0).Bytes))
            For node As Integer = 0 To InfoBlocks(0).Bytes.Length / 72 - 1
                SubMeshReader.BaseStream.Position = node * 72 + 4
                SubMeshes(node).ShaderIndex = SubMeshReader.ReadInt16
                SubMeshes(node).Indices.iStart = SubMeshReader.ReadInt16
                SubMeshes(node).Indices.iStop = SubMeshReader.ReadInt16
            Next
            SubMeshReader.Close()
            SubMeshReader = Nothing
        End If
        br.BaseStream.Position = RawHeaderOffset
        ' ReadBlock clamps the count to the bytes left in the stream, so a truncated file yields a
        ' shorter array instead of a read past its end.
        Raw = ReadBlock(br, RawBlockSize)
    End Sub

    ''' <summary>
    ''' Block 0 holds the sub-mesh table, block 1 the triangle-list indices (shorts), block 2 the
    ''' vertex positions (three singles each) and block 3 their texture coordinates (two singles).
    ''' </summary>
    Public Sub InitDX(ByVal Device As Microsoft.DirectX.Direct3D.Device)
        ' Blocks 1 to 3 are only decoded when at least four blocks exist; otherwise Indices and
        ' Vertices stay at the zeroed sizes the constructor gave them.
        If InfoBlockCount > 3 Then
            Dim IndexReader As New IO.BinaryReader(New IO.MemoryStream(InfoBlocks(1).Bytes))
            For i As Integer = 0 To Indices.Length - 1
                Indices(i) = IndexReader.ReadInt16
            Next
            Dim PositionReader As New IO.BinaryReader(New IO.MemoryStream(InfoBlocks(2).Bytes))
            Dim TextureReader As New IO.BinaryReader(New IO.MemoryStream(InfoBlocks(3).Bytes))
            For i As Integer = 0 To Vertices.Length - 1
                ' Each vertex consumes 12 bytes of block 2 and 8 bytes of block 3, and the
                ' arguments are evaluated left to right in x, y, z, u, v order.
                Vertices(i) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured(PositionReader.ReadSingle, PositionReader.ReadSingle, PositionReader.ReadSingle, TextureReader.ReadSingle, TextureReader.ReadSingle)
            Next
        End If
        VertexBuffer = New Microsoft.DirectX.Direct3D.VertexBuffer(GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured), Vertices.Length, Device, Microsoft.DirectX.Direct3D.Usage.WriteOnly, Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured.Format, Microsoft.DirectX.Direct3D.Pool.Default)
        ' The Created handler refills the default-pool buffer whenever Direct3D raises Created,
        ' and the direct call fills it the first time.
        AddHandler VertexBuffer.Created, AddressOf CreateVB
        CreateVB(VertexBuffer, Nothing)
        IndexBuffer = New Microsoft.DirectX.Direct3D.IndexBuffer(GetType(Short), Indices.Length, Device, Microsoft.DirectX.Direct3D.Usage.WriteOnly, Microsoft.DirectX.Direct3D.Pool.Default)
        AddHandler IndexBuffer.Created, AddressOf CreateIB
        CreateIB(IndexBuffer, Nothing)
    End Sub

    Private Shared Function ReadBlock(ByVal br As IO.BinaryReader, ByVal count As Integer) As Byte()
        Dim remaining As Long = Math.Max(0L, br.BaseStream.Length - br.BaseStream.Position)
        Return br.ReadBytes(CInt(Math.Min(CLng(count), remaining)))
    End Function

    Public Sub CreateVB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tVB As Microsoft.DirectX.Direct3D.VertexBuffer = sender
        ' Locking at offset 0 with no flags exposes the buffer as an array of vertices to copy
        ' into.
        Dim GV() As Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured = tVB.Lock(0, 0)
        For i As Integer = 0 To Vertices.Length - 1
            GV(i) = Vertices(i)
        Next
        tVB.Unlock()
    End Sub

    Public Sub CreateIB(ByVal sender As Object, ByVal e As EventArgs)
        Dim tIB As Microsoft.DirectX.Direct3D.IndexBuffer = sender
        Dim GI() As Short = tIB.Lock(0, 0)
        For i As Integer = 0 To Indices.Length - 1
            GI(i) = Indices(i)
        Next
        tIB.Unlock()
    End Sub

    Public Sub Render(ByVal Device As Microsoft.DirectX.Direct3D.Device, ByVal Shaders() As XapienC.Shaders.ShaderStruct, ByVal FillMode As RenderMode)
        Try
            If InfoBlockCount > 0 Then
                ' Ambient is reset to white on every call because the wireframe pass below leaves
                ' it black.
                Device.RenderState.Ambient = System.Drawing.Color.White
                Select Case FillMode
                    Case RenderMode.Point
                        Device.RenderState.FillMode = Microsoft.DirectX.Direct3D.FillMode.Point
                    Case RenderMode.WireFrame
                        Device.RenderState.FillMode = Microsoft.DirectX.Direct3D.FillMode.WireFrame
                    Case RenderMode.Shaded, RenderMode.ShadedWireframe, RenderMode.Textured, RenderMode.TexturedMesh
                        Device.RenderState.FillMode = Microsoft.DirectX.Direct3D.FillMode.Solid
                End Select
                Device.Indices = Me.IndexBuffer
                Device.SetStreamSource(0, Me.VertexBuffer, 0)
                Device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured.Format
                For t As Integer = 0 To ((Me.SubMeshes.Length - 1))
                    If FillMode = RenderMode.Textured Or FillMode = RenderMode.TexturedMesh Then
                        Device.SetSamplerState(0, Microsoft.DirectX.Direct3D.SamplerStageStates.AddressU, Microsoft.DirectX.Direct3D.TextureAddress.Wrap)
                        Device.SetSamplerState(0, Microsoft.DirectX.Direct3D.SamplerStageStates.AddressV, Microsoft.DirectX.Direct3D.TextureAddress.Wrap)
                        Device.TextureState(0).TextureCoordinateIndex = 0
                        Device.TextureState(0).ColorOperation = Microsoft.DirectX.Direct3D.TextureOperation.Modulate
                        Device.TextureState(0).ColorArgument1 = Microsoft.DirectX.Direct3D.TextureArgument.TextureColor
                        Device.TextureState(0).ColorArgument2 = Microsoft.DirectX.Direct3D.TextureArgument.Diffuse
                        ' Textures are looked up through the sub-mesh's ShaderIndex, which the
                        ' partition has already redirected away from duplicate shader slots.
                        Device.SetTexture(0, Shaders(Me.SubMeshes(t).ShaderIndex).Texture)
                    Else
                        Device.SetTexture(0, Nothing)
                    End If
                    ' iStop is used as an index count, so iStart 30 and iStop 90 draw 30 triangles
                    ' starting at index 30.
                    Device.DrawIndexedPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, 0, 0, Me.Vertices.Length, Me.SubMeshes(t).Indices.iStart, Me.SubMeshes(t).Indices.iStop / 3)
                Next
                ' The overlay draws the whole index buffer as a black wireframe on top of the
                ' solid pass, with no texture.
                If FillMode = RenderMode.ShadedWireframe Or FillMode = RenderMode.TexturedMesh Then
                    Device.SetTexture(0, Nothing)
                    Device.RenderState.Ambient = System.Drawing.Color.Black
                    Device.RenderState.FillMode = Microsoft.DirectX.Direct3D.FillMode.WireFrame
                    Device.Indices = Me.IndexBuffer
                    Device.SetStreamSource(0, Me.VertexBuffer, 0)
                    Device.VertexFormat = Microsoft.DirectX.Direct3D.CustomVertex.PositionTextured.Format
                    Device.DrawIndexedPrimitives(Microsoft.DirectX.Direct3D.PrimitiveType.TriangleList, 0, 0, Me.Vertices.Length, 0, Me.Indices.Length / 3)
                End If
            End If
        Catch ex As Exception
            ' Any failure while drawing is written to the console, so one bad mesh does not stop
            ' the caller.
            Console.WriteLine(ex.Message)
        End Try
    End Sub

End Structure

Public Structure InfoBlocks
    Public Size As Integer
    Public Offset As Integer
    Public Bytes() As Byte

    Public Function Read(ByVal br As IO.BinaryReader)
        ' Skips the first 8 bytes of each 16-byte table entry.
        br.BaseStream.Position += 8
        Size = br.ReadInt32
        Offset = br.ReadInt32
    End Function
End Structure
