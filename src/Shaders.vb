' Finds the bitmap tags that a shader tag points to in the open map, and declares two structures
' for holding a shader's textures and tag indices. Each function seeks the shared reader
' Globals.Map.BR to a reflexive at a fixed offset inside the tag's metadata. It reads the
' reflexive's count and pointer, turns the pointer into a file offset, then reads a tag ID there
' and resolves it with LocateByID. The functions leave the shared reader at a new position, so
' callers must seek again before their own reads.
Imports Microsoft.DirectX.Direct3D
Public Module Shaders
    ''' <summary>
    ''' Pairs a shader name with loaded Direct3D textures, keeping the main texture and the two
    ''' detail textures side by side.
    ''' </summary>
    Public Structure ShaderStruct
        Dim Name As String
        Dim Texture As Microsoft.DirectX.Direct3D.Texture
        Dim DetailA As Microsoft.DirectX.Direct3D.Texture
        Dim DetailB As Microsoft.DirectX.Direct3D.Texture
    End Structure

    ''' <summary>
    ''' Holds integer values for each map slot of a shader, kept apart from any loaded texture
    ''' objects.
    ''' </summary>
    Public Structure ShaderBlock
        Dim Template As Integer
        Dim Bump As Integer
        Dim Specular As Integer
        Dim Cube As Integer
        Dim Diffuse As Integer
        Dim Glow As Integer
        Dim Multipurpose As Integer
        Dim DetailA As Integer
        Dim DetailB As Integer
        Dim Microdetail As Integer
    End Structure

    ''' <summary>
    ''' Tries three places in turn and resolves the first ID that is not -1: element offset +4 of
    ''' the reflexive at meta+12, then +0xC of that same block, then +4 of the reflexive at meta+44.
    ''' If all three are -1, the -1 is still passed on to LocateByID. Neither reflexive's count is
    ''' checked here.
    ''' </summary>
    Public Function FindBitmap(ByVal Tag As Integer) As Integer
        Dim Value As Integer
        Dim R As [Shared].HaloMapStruct.Reflexive
        R.Location = 12
        Globals.Map.BR.BaseStream.Seek(Globals.Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
        R.Count = Globals.Map.BR.ReadInt32
        ' Pointers in the map are stored with MapMagic added, so subtracting it gives a file
        ' offset. For example, a stored value of MapMagic + &H100 seeks to &H100.
        R.Offset = Globals.Map.BR.ReadInt32 - Globals.Map.MapMagic
        Globals.Map.BR.BaseStream.Seek(R.Offset + &H4, IO.SeekOrigin.Begin)
        Value = Globals.Map.BR.ReadInt32
        If Value = -1 Then
            Globals.Map.BR.BaseStream.Seek(R.Offset + &HC, IO.SeekOrigin.Begin)
            Value = Globals.Map.BR.ReadInt32
            If Value = -1 Then
                R.Location = 44
                Globals.Map.BR.BaseStream.Seek(Globals.Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
                R.Count = Globals.Map.BR.ReadInt32
                R.Offset = Globals.Map.BR.ReadInt32 - Globals.Map.MapMagic
                Globals.Map.BR.BaseStream.Seek(R.Offset + &H4, IO.SeekOrigin.Begin)
                Value = Globals.Map.BR.ReadInt32
            End If
        End If
        Return Globals.Map.LocateByID(Value)
    End Function

    ''' <summary>
    ''' Returns -1 when the reflexive at meta+168 has fewer than 2 entries, or when the ID at block
    ''' offset +0xC is -1. Otherwise it returns the tag index that LocateByID finds.
    ''' </summary>
    Public Function FindDetailA(ByVal Tag As Integer) As Integer
        Dim Value As Integer
        Dim R As [Shared].HaloMapStruct.Reflexive
        R.Location = 168
        Globals.Map.BR.BaseStream.Seek(Globals.Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
        R.Count = Globals.Map.BR.ReadInt32
        R.Offset = Globals.Map.BR.ReadInt32 - Globals.Map.MapMagic
        If R.Count < 2 Then
            Return -1
        Else
            Globals.Map.BR.BaseStream.Seek(R.Offset + &HC, IO.SeekOrigin.Begin)
            Value = Globals.Map.BR.ReadInt32
            If Value = -1 Then
                Return -1
            Else
                Return Globals.Map.LocateByID(Value)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the same reflexive as FindDetailA but needs at least 3 entries, and reads its ID at
    ''' block offset +0x18. It returns -1 when either condition fails.
    ''' </summary>
    Public Function FindDetailB(ByVal Tag As Integer) As Integer
        Dim Value As Integer
        Dim R As [Shared].HaloMapStruct.Reflexive
        R.Location = 168
        Globals.Map.BR.BaseStream.Seek(Globals.Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
        R.Count = Globals.Map.BR.ReadInt32
        R.Offset = Globals.Map.BR.ReadInt32 - Globals.Map.MapMagic
        If R.Count < 3 Then
            Return -1
        Else
            Globals.Map.BR.BaseStream.Seek(R.Offset + &H18, IO.SeekOrigin.Begin)
            Value = Globals.Map.BR.ReadInt32
            If Value = -1 Then
                Return -1
            Else
                Return Globals.Map.LocateByID(Value)
            End If
        End If
    End Function
End Module
