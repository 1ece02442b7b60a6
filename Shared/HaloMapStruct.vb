Namespace [Shared]

    ''' <summary>
    ''' One open Xbox .map file: its header, its tag table and the structure BSPs that its scenario
    ''' lists. Every offset below is read where it is used, with the field it holds.
    ''' </summary>
    Public Class HaloMapStruct

#Region "Members"

        Public BR As IO.BinaryReader
        Public BW As IO.BinaryWriter
        Public MapFile As String
        Public MapDir As String
        Public MapName As String
        Public MapMagic As Long
        Public TagCount As Integer
        Public Tags() As TagItem
        Public BspCount As Integer
        Public Bsp() As BspItem

#End Region

#Region "Structures"

        Public Structure TagItem
            Dim TagType As String
            Dim Filename As String
            Dim Identifier As Integer
            Dim MetaOffset As Long
        End Structure

        Public Structure BspItem
            Dim Tag As Integer
            Dim Magic As Long
        End Structure

        Public Structure Reflexive
            Dim Location As Integer
            Dim Count As Integer
            Dim Offset As Long
            Dim Size As Integer
        End Structure

#End Region

#Region "Methods"

        Public Sub New(ByVal FileName As String)
            ' BinaryStatePartition opens the same file again while it is open here.
            Dim FS As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.ReadWrite)
            BR = New IO.BinaryReader(FS)
            BW = New IO.BinaryWriter(FS)
            MapFile = IO.Path.GetFullPath(FileName)
            MapDir = IO.Path.GetDirectoryName(MapFile)
            MapName = ReadString(&H198)                     'Header: map name

            BR.BaseStream.Position = &H10
            Dim IndexOffset As Long = BR.ReadInt32()        'Header: index offset
            Dim IndexSize As Long = BR.ReadInt32()          'Header: index size; the meta follows the index
            BR.BaseStream.Position = &H2C4
            Dim FileTableOffset As Long = BR.ReadInt32()    'Header: file-name table
            BR.BaseStream.Position = &H2CC
            Dim FileIndexOffset As Long = BR.ReadInt32()    'Header: file-name index, one offset a tag

            BR.BaseStream.Position = IndexOffset
            Dim PrimaryMagic As Long = BR.ReadInt32() - (IndexOffset + 32) 'Index: tag-class list pointer; the list follows the 32-byte index header
            BR.ReadInt32()                                  'Index: tag-class count
            Dim TableOffset As Long = BR.ReadInt32() - PrimaryMagic        'Index: tag table pointer
            Dim ScenarioID As Integer = BR.ReadInt32()      'Index: scenario tag ID
            BR.BaseStream.Position = IndexOffset + &H18
            TagCount = BR.ReadInt32()                       'Index: tag count

            ReDim Tags(TagCount - 1)
            Dim Pointers(TagCount - 1) As Integer
            For i As Integer = 0 To TagCount - 1
                ' Tag entries are 16 bytes: class, ID, meta pointer, meta size.
                BR.BaseStream.Position = TableOffset + i * 16
                Dim TagClass() As Char = BR.ReadChars(4)   'The class is stored reversed, "rncs" for scnr
                Array.Reverse(TagClass)
                Tags(i).TagType = LCase(New String(TagClass))
                Tags(i).Identifier = BR.ReadInt32()
                Pointers(i) = BR.ReadInt32()
                BR.BaseStream.Position = FileIndexOffset + i * 4
                Tags(i).Filename = ReadString(FileTableOffset + BR.ReadInt32())
            Next
            ' The first tag's meta starts right after the index, which gives the magic.
            If TagCount > 0 Then MapMagic = Pointers(0) - (IndexOffset + IndexSize)
            For i As Integer = 0 To TagCount - 1
                If Pointers(i) <> 0 Then Tags(i).MetaOffset = Pointers(i) - MapMagic
            Next

            ' Structure BSPs have no meta pointer in the table: the scenario's list at +528 gives
            ' each one's section, 68 bytes an entry.
            BspCount = 0
            Dim Scenario As Integer = LocateByID(ScenarioID)
            If Scenario < 0 Then Exit Sub
            BR.BaseStream.Position = Tags(Scenario).MetaOffset + 528
            BspCount = BR.ReadInt32()
            Dim BspList As Long = BR.ReadInt32() - MapMagic
            ReDim Bsp(BspCount - 1)
            For i As Integer = 0 To BspCount - 1
                BR.BaseStream.Position = BspList + i * 68
                Dim SectionOffset As Long = BR.ReadInt32()  'BSP section file offset
                BR.ReadInt32()                              'BSP section size
                Dim SectionMagic As Long = BR.ReadInt32()   'BSP section address
                BR.BaseStream.Position += 8
                Bsp(i).Tag = LocateByID(BR.ReadInt32())     'sbsp tag ID at +20
                ' The section starts with its size, then the address of the sbsp meta.
                BR.BaseStream.Position = SectionOffset + 4
                Bsp(i).Magic = BR.ReadInt32()
                If Bsp(i).Tag >= 0 Then Tags(Bsp(i).Tag).MetaOffset = Bsp(i).Magic - SectionMagic + SectionOffset
            Next
        End Sub

        ''' <summary>
        ''' The index of the tag whose Identifier is ID, or -1 when no tag has it.
        ''' </summary>
        Public Function LocateByID(ByVal ID As Integer) As Integer
            If ID = -1 Then Return -1
            For i As Integer = 0 To TagCount - 1
                If Tags(i).Identifier = ID Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' A string ID's low 16 bits index the string table named in the header.
        ''' </summary>
        Public Function GetString(ByVal ID As Integer) As String
            BR.BaseStream.Position = &H16C
            Dim StringIndexOffset As Long = BR.ReadInt32()  'Header: string ID index
            Dim StringTableOffset As Long = BR.ReadInt32()  'Header: string ID table
            BR.BaseStream.Position = StringIndexOffset + (ID And &HFFFF) * 4
            Return ReadString(StringTableOffset + BR.ReadInt32())
        End Function

        Public Sub Close()
            BW.Flush()
            BR.Close()
        End Sub

        Private Function ReadString(ByVal Offset As Long) As String
            BR.BaseStream.Position = Offset
            Dim Text As String = ""
            Dim c As Char = BR.ReadChar()
            While c <> ChrW(0)
                Text += c
                c = BR.ReadChar()
            End While
            Return Text
        End Function

#End Region

    End Class

End Namespace
