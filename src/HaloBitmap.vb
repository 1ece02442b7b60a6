Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' The first bitmap of a bitm tag as a texture. Its pixel data lies in this map or a shared map,
''' picked by the pointer's top two bits as in MeshHeader.New.
''' </summary>
Public Class HaloBitmap

    Private Device As Direct3D.Device
    Public Texture3D As Texture

    Public Sub New(ByVal iDevice As Direct3D.Device)
        Device = iDevice
    End Sub

    Public Sub Load(ByVal Tag As Integer, ByVal ThisMap As IO.FileStream, ByVal MainMenu As IO.FileStream, ByVal SinglePlayerShared As IO.FileStream, ByVal SharedMap As IO.FileStream)
        ' The bitmaps block is at +68 of the meta, 116 bytes an entry.
        Map.BR.BaseStream.Seek(Map.Tags(Tag).MetaOffset + 68, IO.SeekOrigin.Begin)
        If Map.BR.ReadInt32 = 0 Then Exit Sub
        Dim Entry As Long = Map.BR.ReadInt32 - Map.MapMagic
        Map.BR.BaseStream.Seek(Entry + 4, IO.SeekOrigin.Begin)
        Dim Width As Short = Map.BR.ReadInt16            '+4 Width
        Dim Height As Short = Map.BR.ReadInt16           '+6 Height
        Map.BR.BaseStream.Seek(Entry + 12, IO.SeekOrigin.Begin)
        Dim BitmapFormat As Short = Map.BR.ReadInt16     '+12 Format
        Map.BR.BaseStream.Seek(Entry + 28, IO.SeekOrigin.Begin)
        Dim DataPointer As Long = Unsigned(Map.BR.ReadInt32) '+28 Pixel data pointer
        Map.BR.BaseStream.Seek(Entry + 52, IO.SeekOrigin.Begin)
        Dim DataSize As Integer = Map.BR.ReadInt32       '+52 Pixel data size

        Dim Source As IO.FileStream = New IO.FileStream() {ThisMap, MainMenu, SharedMap, SinglePlayerShared}(CInt(DataPointer >> 30))
        Source.Position = DataPointer And &H3FFFFFFF
        Dim Pixels(DataSize - 1) As Byte
        Source.Read(Pixels, 0, DataSize)
        Texture3D = New Texture(Device, Width, Height, 1, Usage.None, TextureFormat(BitmapFormat), Pool.Managed)
        Texture3D.LockRectangle(0, LockFlags.None).Write(Pixels, 0, DataSize)
        Texture3D.UnlockRectangle(0)
    End Sub

    Private Shared Function TextureFormat(ByVal BitmapFormat As Short) As Direct3D.Format
        Select Case BitmapFormat
            Case 0 : Return Direct3D.Format.A8
            Case 1, 2 : Return Direct3D.Format.L8
            Case 3 : Return Direct3D.Format.A8L8
            Case 6 : Return Direct3D.Format.R5G6B5
            Case 8 : Return Direct3D.Format.A1R5G5B5
            Case 9 : Return Direct3D.Format.A4R4G4B4
            Case 10 : Return Direct3D.Format.X8R8G8B8
            Case 14 : Return Direct3D.Format.Dxt1
            Case 15 : Return Direct3D.Format.Dxt3
            Case 16 : Return Direct3D.Format.Dxt5
            Case 17 : Return Direct3D.Format.P8
            Case Else : Return Direct3D.Format.A8R8G8B8
        End Select
    End Function

End Class
