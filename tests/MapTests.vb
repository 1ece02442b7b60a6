' Tests HaloMapStruct on a map written by MapBuilder, covering header fields, each tag's class,
' name and ID, stored pointers turned into file offsets, the BSP table and LocateByID, plus the
' Unsigned, Rand and RandomRGBColor helpers.
Imports [Shared]

''' <summary>
''' The map reader: header, tag table and structure BSPs of a map made by MapBuilder.
''' </summary>
Public Class MapTests

    <Fact>
    Public Sub AMapOpensWithItsTagsAndBsps()
        Dim File As String = NewMap()
        Dim M As New HaloMapStruct(File)
        Try
            Assert.Equal("test", M.MapName)
            Assert.Equal(IO.Path.GetDirectoryName(File), M.MapDir)
            Assert.Equal(MapBuilder.Names.Length, M.TagCount)
            For i As Integer = 0 To M.TagCount - 1
                Assert.Equal(MapBuilder.Classes(i), M.Tags(i).TagType)
                Assert.Equal(MapBuilder.Names(i), M.Tags(i).Filename)
                Assert.Equal(MapBuilder.ID(i), M.Tags(i).Identifier)
            Next
            ' A stored pointer less MapMagic is the file offset: the sky's first field is its model.
            M.BR.BaseStream.Position = M.Tags(MapBuilder.Sky).MetaOffset + 4
            Assert.Equal(MapBuilder.ID(MapBuilder.ModeSky), M.BR.ReadInt32)
            Assert.Equal(1, M.BspCount)
            Assert.Equal(MapBuilder.Sbsp, M.Bsp(0).Tag)
            ' Magic is BspBase, and the sbsp tag's MetaOffset leads to its mesh count of 2 at
            ' +&HAC.
            Assert.Equal(MapBuilder.BspBase, M.Bsp(0).Magic)
            M.BR.BaseStream.Position = M.Tags(MapBuilder.Sbsp).MetaOffset + &HAC
            Assert.Equal(2, M.BR.ReadInt32)
            Assert.Equal(MapBuilder.Itmc, M.LocateByID(MapBuilder.ID(MapBuilder.Itmc)))
            ' An ID that names no tag, or -1, gives -1.
            Assert.Equal(-1, M.LocateByID(12345))
            Assert.Equal(-1, M.LocateByID(-1))
        Finally
            ' Closed in Finally so the map file is released even when an assertion fails.
            M.Close()
        End Try
    End Sub

    <Fact>
    Public Sub GlobalsAndMathHelpers()
        ' -1 read as an unsigned 32-bit value is 2^32 - 1.
        Assert.Equal(4294967295L, Unsigned(-1))
        Assert.Equal(5L, Unsigned(5))
        ' Six hundred rolls are expected to reach both bounds, so Rand includes 1 and 6.
        Dim Rolls As IEnumerable(Of Long) = Enumerable.Range(0, 600).Select(Function(i) HaloMath.Rand(1, 6)).ToList
        Assert.Equal(1L, Rolls.Min)
        Assert.Equal(6L, Rolls.Max)
        Assert.Equal(HaloMath.RandomRGBColor(3), HaloMath.RandomRGBColor(3))
        Assert.NotEqual(HaloMath.RandomRGBColor(3), HaloMath.RandomRGBColor(4))
    End Sub

End Class
