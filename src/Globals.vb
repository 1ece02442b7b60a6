' Module-level state shared across the program: the main form, the loaded map, a level-of-detail
' model, render settings, the Direct3D device, and a tree view with a TreeNode field for each
' object category. It also defines small value structures for triangle indices, texture
' coordinates, vertices and placed items, plus one helper that reads an Integer's bits as
' unsigned.
Imports [Shared], [Shared].Common

Public Module Globals

#Region "Members"

    ' Drawing
    Public bspMain As frmMain
    Public Map As HaloMapStruct
    Public LOD As Model.LOD_Class
    Public RenderModel As Boolean = False
    Public FillMode As XapienRasterizer.RenderMode
    Public Device As Microsoft.DirectX.Direct3D.Device
    Public Hierarchy As TreeView
    Public nodObjects As TreeNode
    Public nodAI As TreeNode
    Public nodMultiplayer As TreeNode
    Public nodCollections As TreeNode
    Public nodSpawns As TreeNode
    Public nodFlags As TreeNode
    Public nodDevices As TreeNode
    Public nodUnits As TreeNode
    Public nodItems As TreeNode
    Public nodMachines As TreeNode
    Public nodControls As TreeNode
    Public nodLights As TreeNode
    Public nodWeapons As TreeNode
    Public nodEquipment As TreeNode
    Public nodObstacles As TreeNode
    Public nodScenery As TreeNode
    Public nodSoundScenery As TreeNode
    Public nodVehicles As TreeNode
    Public nodBipeds As TreeNode

#End Region

#Region "Functions"

    ''' <summary>
    ''' Hex prints the 32-bit two's-complement digits, so the "&amp;H" string parses back as a
    ''' non-negative Long. For example, -1 becomes "FFFFFFFF", which gives 4294967295, while
    ''' positive inputs come back unchanged.
    ''' </summary>
    Function Unsigned(ByVal Int As Integer) As Long
        Return CLng("&H" & Hex(Int))
    End Function

#End Region

#Region "Structures"

    Public Structure Indices
        Dim i1 As Single
        Dim i2 As Single
        Dim i3 As Single
    End Structure

    Public Structure UV
        Dim U As Single
        Dim V As Single
    End Structure

    Public Structure Verts
        Dim X, Y, Z As Single
    End Structure

    Public Structure Euler
        Public Enum ItemType As Integer
            Euler = 0 'Euler: 00 00 (X)
            Radian = 1 'Radian: 02 00 (A)
        End Enum
        Dim Type As ItemType
        Dim Name As Int16
        Dim Index As Int16
        Dim PositioningOffset As Int32   'The offset of the actual data
        Dim IndexOffset As Int32         'The offset to change
        Dim X, Y, Z As Single
        Dim Yaw, Pitch, Roll, Direction As Single
    End Structure

#End Region

End Module
