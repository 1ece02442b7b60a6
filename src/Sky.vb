''' <summary>
''' Reads fog and ambient colour values from a map's sky tag and applies them to the Direct3D device
''' as linear fog. Load must run first: it stores the map, seeks the map's reader to the tag's meta
''' data and fills SkyData. AmbientColor and Render only read SkyData; before Load it holds zero
''' distances and empty colours.
''' </summary>
Public Class Sky

    Public Map As [Shared].HaloMapStruct
    Dim Tag As Integer

    Public Sub Load(ByRef iMap As [Shared].HaloMapStruct, ByVal iTag As Integer)


        Map = iMap
        Tag = iTag
        SkyData = New SkyTag

        Map.BR.BaseStream.Seek(Map.Tags(Tag).MetaOffset, IO.SeekOrigin.Begin)
        SkyData.Read(Map.BR)

    End Sub

    Private SkyData As SkyTag


    Public ReadOnly Property AmbientColor() As Drawing.Color
        Get
            Return SkyData.AmbientColor
        End Get
    End Property

    Public Sub Render(ByRef VideoD As Microsoft.DirectX.Direct3D.Device)
        With VideoD.RenderState
            .FogColor = SkyData.FogColor
            .FogDensity = SkyData.FogMaxDensity
            .FogStart = SkyData.FogStartDistance
            .FogEnd = SkyData.FogOpaqueDistance
            ' Linear fog uses only the start and end distances, so FogDensity has no effect in
            ' this mode.
            .FogTableMode = Microsoft.DirectX.Direct3D.FogMode.Linear
            .FogEnable = True
        End With
    End Sub

 
    Public Structure SkyTag
        Public AmbientColor As Drawing.Color
        Public AmbientLight As Single
        Public FogColor As Drawing.Color
        Public FogMaxDensity As Single
        Public FogStartDistance As Single
        Public FogOpaqueDistance As Single


        Public Sub Read(ByRef BR As IO.BinaryReader)
            ' Skips 16 bytes from the start of the tag's meta data.
            BR.BaseStream.Seek(16, IO.SeekOrigin.Current)
            BR.ReadInt16()                  '2 - Unknown
            BR.ReadInt16()                  '2 - Unknown
            FogOpaqueDistance = BR.ReadSingle()     '4 - Opaque Distance
            FogMaxDensity = BR.ReadSingle()         '4 - Max Density
            BR.BaseStream.Seek(8, IO.SeekOrigin.Current)
            ' Colour channels are stored as singles scaled by 255, e.g. 0.5 gives CInt(127.5) =
            ' 128; a channel above 1 or below 0 makes FromArgb throw.
            AmbientColor = Drawing.Color.FromArgb(255, CInt(255 * BR.ReadSingle()), CInt(255 * BR.ReadSingle()), CInt(255 * BR.ReadSingle())) '3 - Red/Green/Blue
            FogStartDistance = BR.ReadSingle()  '4 - Start Distance
            FogColor = Drawing.Color.FromArgb(255, CInt(255 * BR.ReadSingle()), CInt(255 * BR.ReadSingle()), CInt(255 * BR.ReadSingle())) '3 - Red/Green/Blue
        End Sub

    End Structure

End Class
