''' <summary>
''' Defines the index range and shader slot each sub-mesh draws with, plus the fill modes Render
''' accepts.
''' </summary>
Public Structure IndiceInfo
    Public iStart As Short
    Public iStop As Short
End Structure

Public Enum RenderMode As Integer
    Point = 1
    WireFrame = 2
    Shaded = 3
    ShadedWireframe = 4
    Textured = 5
    TexturedMesh = 6
End Enum

Public Structure SubMesh
    Public ShaderIndex As Short
    Public Indices As IndiceInfo
End Structure
