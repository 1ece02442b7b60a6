' Tests of the camera and the console: PitchCamera steps and speed cycling, console commands for
' camera speed and fill mode, mouse drags that move the look point, and a console message fading
' out. Window tests keep their window in Main so WindowTests.Dispose closes it, run commands
' through Harness.Type, and read results after Frame or Message renders one more frame.
Imports Microsoft.DirectX

''' <summary>
''' The camera, the console's commands and its messages.
''' </summary>
Public Class ConsoleTests
    Inherits WindowTests

    <Fact>
    Public Sub MoveGoesEachWayByAmountTimesSpeed()
        Dim Camera As New PitchCamera
        Camera.Speed = 2
        Camera.Look(New Vector3(0, 3, 0))
        ' Expected is indexed by the MoveDirection value itself, so the six members must be
        ' numbered 0 to 5 in this order; each step is Speed 2 times 0.5, a distance of 1, and each
        ' opposite pair brings the camera back to the origin.
        Dim Expected()() As Single = {New Single() {0, 1, 0}, New Single() {0, 0, 0}, New Single() {1, 0, 0}, New Single() {0, 0, 0}, New Single() {0, 0, 1}, New Single() {0, 0, 0}}
        ' Looking along +Y with Z up, the left-handed view has +X on the left.
        For Each Towards As PitchCamera.MoveDirection In {PitchCamera.MoveDirection.Forward, PitchCamera.MoveDirection.Backward, PitchCamera.MoveDirection.Left, PitchCamera.MoveDirection.Right, PitchCamera.MoveDirection.Up, PitchCamera.MoveDirection.Down}
            Camera.Move(Towards, 0.5F)
            Assert.Equal(Expected(Towards), {Camera.Position.X, Camera.Position.Y, Camera.Position.Z})
        Next
        Dim Seen As New List(Of Single)
        For i As Integer = 1 To 4
            Camera.CycleSpeed()
            Seen.Add(Camera.Speed)
        Next
        ' Starting at 2, four cycles give four different speeds and end on 2 again, so the speeds
        ' repeat every four steps.
        Assert.Equal(4, Seen.Distinct.Count)
        Assert.Equal(2.0F, Seen.Last)
    End Sub

    <Fact>
    Public Sub SetCameraSpeedSetsTheSpeedOrReportsABadNumber()
        Main = Start()
        Type(Main, "SET_CAMERA_SPEED 2")
        Assert.Equal(2.0F, Main.GameView.Rasterizer.Camera.Speed)
        Assert.Equal("2", Message(Main))
        Assert.Equal("Speed: 2x", Main.GameView.statBar.Panels(1).Text)
        Type(Main, "SET_CAMERA_SPEED FAST")
        ' A word that is not a number reports an error and leaves the speed at 2.
        Assert.StartsWith("###ERROR: ", Message(Main))
        Assert.Equal(2.0F, Main.GameView.Rasterizer.Camera.Speed)
    End Sub

    <Fact>
    Public Sub EachFillCommandSetsTheModeOfTheNextFrame()
        Main = Start(NewMap())
        Dim Modes As New Dictionary(Of String, XapienRasterizer.RenderMode) From {
            {"RASTERIZER_WIREFRAME", XapienRasterizer.RenderMode.WireFrame},
            {"RASTERIZER_VERTEX", XapienRasterizer.RenderMode.Point},
            {"DEBUG_STRUCTURE", XapienRasterizer.RenderMode.TexturedMesh},
            {"RASTERIZER_SHADED", XapienRasterizer.RenderMode.Shaded},
            {"RASTERIZER_SHADED_WIREFRAME", XapienRasterizer.RenderMode.ShadedWireframe}}
        For Each Command As KeyValuePair(Of String, XapienRasterizer.RenderMode) In Modes
            Type(Main, Command.Key & " TRUE")
            ' FillMode is read after a render, since the command takes effect on the next frame.
            Frame(Main)
            Assert.Equal(Command.Value, Globals.FillMode)
            ' An argument other than TRUE or FALSE keeps the mode, FALSE goes back to Textured,
            ' and no argument is an error.
            Type(Main, Command.Key & " MAYBE")
            Frame(Main)
            Assert.Equal(Command.Value, Globals.FillMode)
            Type(Main, Command.Key & " FALSE")
            Frame(Main)
            Assert.Equal(XapienRasterizer.RenderMode.Textured, Globals.FillMode)
            Type(Main, Command.Key)
            Assert.StartsWith("###ERROR: ", Message(Main))
        Next
        ' Diffuse textures go off with FALSE.
        Type(Main, "RASTERIZER_ENVIRONMENT_DIFFUSE_TEXTURES FALSE")
        Frame(Main)
        Assert.Equal(XapienRasterizer.RenderMode.Shaded, Globals.FillMode)
        Type(Main, "RASTERIZER_ENVIRONMENT_DIFFUSE_TEXTURES TRUE")
        Frame(Main)
        Assert.Equal(XapienRasterizer.RenderMode.Textured, Globals.FillMode)
        Type(Main, "FLY AWAY")
        Assert.Equal("Requested function FLY cannot be executed at this time.", Message(Main))
    End Sub

    <Fact>
    Public Sub DraggingWithTheMiddleOrBothButtonsSetsWhereTheCameraLooks()
        Main = Start()
        Dim Seen As New List(Of Single)
        For Each Drag As MouseButtons In {MouseButtons.Left, MouseButtons.Middle, MouseButtons.Right, MouseButtons.Left Or MouseButtons.Right}
            ' OnMouseMove is protected, so it is called by reflection; the mouse X is 1, 2, 3 and
            ' 4 across the four drags.
            GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Main.GameView, {New MouseEventArgs(Drag, 0, Seen.Count + 1, 7, 0)})
            Seen.Add(Main.GameView.Rasterizer.LookPosition.X)
        Next
        ' Left alone leaves X at 0, Middle moves it to the mouse X of 2, Right keeps 2, and Left
        ' with Right moves it to 4.
        Assert.Equal({0.0F, 2.0F, 2.0F, 4.0F}, Seen)
    End Sub

    <Fact>
    Public Sub AMessageFadesOverTwoHundredAndFiftySixFrames()
        Main = Start()
        Main.GameView.Rasterizer.ConsoleMessage("Hello")
        Frame(Main)
        Dim Shown As Microsoft.DirectX.Direct3D.DrawnText = Main.GameView.VideoD.Texts(0)
        Assert.Equal({"Hello", "255", "4", CStr(Main.GameView.Height - 96)}, {Shown.Text, CStr(Shown.Color.A), CStr(Shown.X), CStr(Shown.Y)})
        For i As Integer = 1 To 100 : Frame(Main) : Next
        ' The alpha drops by one a frame, from 255 on the first frame to 155 after 100 more, and
        ' after 156 further frames the text is gone.
        Assert.Equal(155, Main.GameView.VideoD.Texts(0).Color.A)
        For i As Integer = 1 To 156 : Frame(Main) : Next
        Assert.Empty(Main.GameView.VideoD.Texts)
    End Sub

End Class
