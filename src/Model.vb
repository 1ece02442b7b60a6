Imports Microsoft.DirectX.Direct3D

''' <summary>
''' A render model read from a mode tag: its regions as Details, each with its permutations, and
''' the sections that a permutation draws at each level of detail. Each section is read with
''' MeshHeader, whose layout it shares from the section's fourth byte on.
''' </summary>
Public Class Model

#Region "Members"

    Public Enum LOD_Class
        Crap
        SuperLow
        Low
        Medium
        High
        SuperHigh
    End Enum

    Public Structure Permutation
        Dim ScriptName As String
        Dim Sections() As Short     'One section index for each LOD_Class; -1 draws nothing.
    End Structure

    Public Structure Region
        Dim ScriptName As String
        Dim Permutations() As Permutation
    End Structure

    Public Details() As Region
    Public Sections() As MeshHeader
    ' Whether every section's raw data lies in this map file rather than a shared map.
    Public Local As Boolean = True

#End Region

#Region "Methods"

    Public Sub New(ByVal Tag As Integer)
        Dim R As [Shared].HaloMapStruct.Reflexive
        ' Regions: 16 bytes each, the name's string ID at +0 and the permutations block at +8.
        R.Location = 28
        R.Size = 16
        Map.BR.BaseStream.Seek(Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
        R.Count = Map.BR.ReadInt32
        R.Offset = Map.BR.ReadInt32 - Map.MapMagic
        ReDim Details(R.Count - 1)
        For i As Integer = 0 To Details.Length - 1
            Map.BR.BaseStream.Seek(R.Offset + i * R.Size + 8, IO.SeekOrigin.Begin)
            Dim PermutationCount As Integer = Map.BR.ReadInt32
            Dim PermutationOffset As Long = Map.BR.ReadInt32 - Map.MapMagic
            Map.BR.BaseStream.Seek(R.Offset + i * R.Size, IO.SeekOrigin.Begin)
            Details(i).ScriptName = Map.GetString(Map.BR.ReadInt32)
            ' Permutations: 16 bytes each, the name's string ID, then six section indices from
            ' Crap to SuperHigh.
            ReDim Details(i).Permutations(PermutationCount - 1)
            For p As Integer = 0 To PermutationCount - 1
                Map.BR.BaseStream.Seek(PermutationOffset + p * 16, IO.SeekOrigin.Begin)
                Dim NameID As Integer = Map.BR.ReadInt32
                ReDim Details(i).Permutations(p).Sections(LOD_Class.SuperHigh)
                For l As Integer = 0 To LOD_Class.SuperHigh
                    Details(i).Permutations(p).Sections(l) = Map.BR.ReadInt16
                Next
                Details(i).Permutations(p).ScriptName = Map.GetString(NameID)
            Next
        Next

        ' Sections: 92 bytes each at +36, the geometry that MeshHeader reads starting at +4.
        R.Location = 36
        R.Size = 92
        Map.BR.BaseStream.Seek(Map.Tags(Tag).MetaOffset + R.Location, IO.SeekOrigin.Begin)
        R.Count = Map.BR.ReadInt32
        R.Offset = Map.BR.ReadInt32 - Map.MapMagic
        ReDim Sections(R.Count - 1)
        For i As Integer = 0 To Sections.Length - 1
            ' The raw data pointer's top two bits name the file that holds it, 0 for this map.
            Map.BR.BaseStream.Seek(R.Offset + i * R.Size + 44, IO.SeekOrigin.Begin)
            If Unsigned(Map.BR.ReadInt32) >> 30 <> 0 Then Local = False
            Map.BR.BaseStream.Seek(R.Offset + i * R.Size + 4, IO.SeekOrigin.Begin)
            Sections(i) = New MeshHeader(Map.BR, Map.MapMagic, 0)
        Next
    End Sub

    Public Sub InitDX(ByVal Device As Device)
        For i As Integer = 0 To Sections.Length - 1
            Sections(i).InitDX(Device)
        Next
    End Sub

    ''' <summary>
    ''' Draws, for each region, one permutation's section at the level of detail: with Checked, the
    ''' permutation checked in that region's submenu of the Game View's Render menu, else the first.
    ''' </summary>
    Public Sub Render(ByVal Device As Device, ByVal LOD As LOD_Class, ByVal Checked As Boolean)
        For i As Integer = 0 To Details.Length - 1
            Dim Chosen As Integer = 0
            For p As Integer = 0 To Details(i).Permutations.Length - 1
                If Checked AndAlso bspMain.GameView.mnuRender.Items(i).Items(p).Checked Then Chosen = p
            Next
            If Details(i).Permutations.Length > 0 Then
                Dim Section As Short = Details(i).Permutations(Chosen).Sections(LOD)
                If Section >= 0 And Section < Sections.Length Then Sections(Section).Render(Device, Nothing, RenderMode.Shaded)
            End If
        Next
    End Sub

#End Region

End Class
