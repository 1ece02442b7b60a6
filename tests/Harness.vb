Imports Microsoft.DirectX.Direct3D

''' <summary>
''' Starts the main window as the program does, types console commands and renders frames.
''' </summary>
Public Module Harness

    Public Function Start(Optional ByVal MapFile As String = Nothing) As frmMain
        Dim Main As New frmMain
        Main.Show()
        If Not MapFile Is Nothing Then Main.OpenMap(MapFile)
        Return Main
    End Function

    ''' <summary>A map in a new folder of its own.</summary>
    Public Function NewMap(Optional ByVal WithSky As Boolean = True, Optional ByVal SceneryCount As Integer = 3) As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "xapienc-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        MapBuilder.Build(IO.Path.Combine(Folder, "test.map"), WithSky, SceneryCount)
        Return IO.Path.Combine(Folder, "test.map")
    End Function

    ''' <summary>Runs a command as Return does at the console once it is typed.</summary>
    Public Sub Type(ByVal Main As frmMain, ByVal Command As String)
        GetType(XapienRasterizer).GetField("Command", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Main.GameView.Rasterizer, Command)
        Main.GameView.Rasterizer.Interpret()
    End Sub

    ''' <summary>The draw calls of one more frame.</summary>
    Public Function Frame(ByVal Main As frmMain) As List(Of DrawCall)
        Main.GameView.Rasterizer.Render()
        Return Main.GameView.VideoD.DrawCalls
    End Function

    ''' <summary>The console message that one more frame shows.</summary>
    Public Function Message(ByVal Main As frmMain) As String
        Frame(Main)
        Return Main.GameView.VideoD.Texts(0).Text
    End Function

    ''' <summary>The draw calls of a frame that drew one of the meshes given.</summary>
    Public Function DrawsOf(ByVal Calls As List(Of DrawCall), ByVal Meshes() As MeshHeader) As List(Of DrawCall)
        Return Calls.Where(Function(c) Meshes.Any(Function(m) m.VertexBuffer Is c.VertexBuffer)).ToList
    End Function

End Module

''' <summary>Tests that start the main window, which each closes again with its map.</summary>
Public MustInherit Class WindowTests
    Implements IDisposable

    Protected Main As frmMain

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Main Is Nothing Then Main.CloseMap() : Main.Close()
    End Sub

End Class
