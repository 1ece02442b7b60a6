' Drives a Direct3D map viewer with a keyboard-typed command console. The constructor stores the
' devices, and MapOpened then scans the map's tags for a scenario and its sky. Render is called
' once per frame: it polls the keyboard, moves and aims the camera, fades the last console message
' and draws either the BSP with its sky or a single model. Pressing the grave key makes Render
' enter Console, a blocking loop that builds a command string from key presses. Interpret then
' turns that string into changes to FillMode or RenderSky. ConsoleMessage and Render share Message
' and NewMessage to show feedback.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound

Public Class XapienRasterizer
    ''' <summary>
    ''' FillMode holds one of these values. Render copies it into Globals.FillMode each frame a BSP
    ''' is drawn, and Interpret switches between the values.
    ''' </summary>
    Public Enum RenderMode
        Point = 1
        WireFrame = 2
        Shaded = 3
        ShadedWireframe = 4
        Textured = 5
        TexturedMesh = 6
    End Enum
    Public Parent As Control
    Public Camera As PitchCamera
    Public Device As Microsoft.DirectX.Direct3D.Device
    Public SoundD As Microsoft.DirectX.DirectSound.Device
    Public KeyboardD As Microsoft.DirectX.DirectInput.Device
    Private Message As String
    Private BspMesh As Microsoft.DirectX.Direct3D.Mesh
    Private Command As String
    ''' <summary>
    ''' A value of -1 means no map, and Render draws a scenario only when the value is 0 or more.
    ''' MapOpened sets it to 0 and MapClosed sets it back to -1.
    ''' </summary>
    Private BspIndex As Integer
    Private Material As Microsoft.DirectX.Direct3D.Material
    Private FillMode As RenderMode
    Private RenderSky As Boolean
    Private NewMessage As Boolean
    Private ConsoleFont As Microsoft.DirectX.Direct3D.Font
    Public SoundBuffer As Microsoft.DirectX.DirectSound.Buffer
    ''' <summary>
    ''' Set through LookPosition; each frame Render turns it into the camera's look direction.
    ''' </summary>
    Private LastMousePos As Globals.Verts
    Public SkyModel As Model
    Private SkyFog As Sky
    Public Model As Model
    Public Rendering As Boolean = False
    Public Scenario As Tags.Scnr
    ''' <summary>
    ''' Only stores the devices and builds the console font; the map is taken later by MapOpened.
    ''' Keeping BspIndex at -1 stops Render from drawing a scenario until then.
    ''' </summary>
    Public Sub New(ByRef iXC As Control, ByRef iDev As Microsoft.DirectX.Direct3D.Device, ByRef iSnd As Microsoft.DirectX.DirectSound.Device, ByRef iIpt As Microsoft.DirectX.DirectInput.Device, ByRef iMap As [Shared].HaloMapStruct)
        Device = iDev
        SoundD = iSnd
        KeyboardD = iIpt
        Parent = iXC
        ConsoleFont = New Microsoft.DirectX.Direct3D.Font(Device, New Drawing.Font("Verdana", 10, Drawing.FontStyle.Bold))
        NewMessage = False
        FillMode = RenderMode.Textured
        BspIndex = -1
        RenderSky = True
        Camera = New PitchCamera
    End Sub

    ''' <summary>
    ''' Scans every tag and handles only scnr tags, so if a map held several, the last one would
    ''' win.
    ''' </summary>
    Public Sub MapOpened(ByRef iMap As [Shared].HaloMapStruct)
        Globals.Map = iMap
        Dim i As Integer
        For i = 0 To Globals.Map.TagCount - 1
            Select Case LCase(Globals.Map.Tags(i).TagType)
                Case "scnr"
                    Scenario = New Tags.Scnr(i, Device)
                    Scenario.GetHierarchy(Globals.bspMain.trvHierarchy)
                    BspIndex = 0
                    ' The first entry of the scenario's sky list (+8) names its sky, whose ID is at +4.
                    Globals.Map.BR.BaseStream.Seek(Globals.Map.Tags(i).MetaOffset + 8, IO.SeekOrigin.Begin)
                    ' Clearing the sky first makes sure a map without a sky does not keep the
                    ' previous map's sky.
                    SkyFog = Nothing
                    SkyModel = Nothing
                    ' The count sits at +8 and is read first, which leaves the reader at the
                    ' pointer just after it. The nested ReadInt32 on the next line reads that
                    ' pointer.
                    If Globals.Map.BR.ReadInt32 > 0 Then
                        Globals.Map.BR.BaseStream.Seek(Globals.Map.BR.ReadInt32 - Globals.Map.MapMagic + 4, IO.SeekOrigin.Begin)
                        Dim SkyTag As Integer = Globals.Map.LocateByID(Globals.Map.BR.ReadInt32)
                        ' A negative index from LocateByID means the sky tag was not found, and
                        ' the sky is then skipped.
                        If SkyTag >= 0 Then
                            SkyFog = New Sky
                            SkyFog.Load(Globals.Map, SkyTag)
                            Dim SkyTags As New Tags.Sky(SkyTag)
                            If Not SkyTags.Model Is Nothing Then SkyModel = SkyTags.Model.Mesh
                        End If
                    End If
            End Select
        Next
    End Sub

    Public Sub MapClosed()
        BspIndex = -1
        Tags.StartOver()
    End Sub

    ''' <summary>
    ''' Called once per frame. Console blocks until it closes, so frames stop while the console is
    ''' open.
    ''' </summary>
    Public Sub Render()
        Static MessageAge As Long
        If KeyboardD.GetCurrentKeyboardState()(Key.Grave) Then
            Console()
        End If

        Device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Drawing.Color.White, 1, 0)
        Device.BeginScene()

        ' Each held key moves the camera by a fixed step of 0.04 per frame, so movement depends on
        ' the frame rate.
        If KeyboardD.GetCurrentKeyboardState()(Key.W) Then
            Camera.Move(PitchCamera.MoveDirection.Forward, 0.04F)
        End If
        If KeyboardD.GetCurrentKeyboardState()(Key.S) Then
            Camera.Move(PitchCamera.MoveDirection.Backward, 0.04F)
        End If
        If KeyboardD.GetCurrentKeyboardState()(Key.A) Then
            Camera.Move(PitchCamera.MoveDirection.Left, 0.04F)
        End If
        If KeyboardD.GetCurrentKeyboardState()(Key.D) Then
            Camera.Move(PitchCamera.MoveDirection.Right, 0.04F)
        End If
        If KeyboardD.GetCurrentKeyboardState()(Key.R) Then
            Camera.Move(PitchCamera.MoveDirection.Up, 0.04F)
        End If
        If KeyboardD.GetCurrentKeyboardState()(Key.F) Then
            Camera.Move(PitchCamera.MoveDirection.Down, 0.04F)
        End If
        ' CycleSpeed runs on every frame that shift is held, so a long press steps through several
        ' speeds.
        If KeyboardD.GetCurrentKeyboardState()(Key.LeftShift) Or KeyboardD.GetCurrentKeyboardState()(Key.RightShift) Then
            Camera.CycleSpeed()
            ConsoleMessage("Camera speed is now " + Camera.Speed.ToString + "x.")
        End If
        Dim vLooking As New Vector3
        ' The mouse position is turned into an angle around the vertical. At half the width the
        ' angle is 4*((2*0.5)-0.5) = 2 radians, which gives X = sin 2 ≈ 0.91 and Y = cos 2 ≈
        ' -0.42.
        vLooking.X = Math.Sin(4 * ((2 * (LastMousePos.X / Parent.Width)) - 0.5F))
        vLooking.Y = Math.Cos(4 * ((2 * (LastMousePos.X / Parent.Width)) - 0.5F))
        ' Height sets the vertical part of the look vector: Z is 2.5 at the top edge, 0.5 at mid
        ' height and -1.5 at the bottom.
        vLooking.Z = 2 - ((4 * (LastMousePos.Y / Parent.Height)) - 0.5F)
        Camera.Look(vLooking)
        Device.Transform.View = Camera.View

        ' MessageAge is a Static local, so it survives between frames. A new message restarts the
        ' fade.
        If NewMessage Then
            MessageAge = 0
            NewMessage = False
        End If
        ' Alpha is 255 - MessageAge, so a message fades over 256 frames and is then hidden. After
        ' 100 frames the alpha is 155.
        If MessageAge < 256 Then
            ConsoleFont.DrawText(Nothing, Message, 4, Parent.Height - 96, Drawing.Color.FromArgb(CInt(255 - MessageAge), 102, 0, 255))
        End If
        ' The count keeps rising after 256, which keeps the text hidden until a new message resets
        ' it.
        MessageAge += 1

        ' Globals.RenderModel picks between the whole BSP view and viewing only Me.Model.
        If Not Globals.RenderModel Then
            If BspIndex >= 0 Then
                ' Scenario.Render is given only the BSP index, so the fill mode is published
                ' through Globals.FillMode before drawing.
                Globals.FillMode = Me.FillMode
                Device.RenderState.FogEnable = False
                ' The sky is drawn before the scenario so the BSP is drawn over it. AndAlso avoids
                ' reading Local when there is no sky model.
                If RenderSky And Not SkyFog Is Nothing Then
                    SkyFog.Render(Device)
                    If Not SkyModel Is Nothing AndAlso SkyModel.Local Then SkyModel.Render(Device, XapienC.Model.LOD_Class.SuperHigh, False)
                End If
                Scenario.Render(BspIndex, 0)
            End If
        Else
            If Not Me.Model Is Nothing Then
                If Model.Local Then
                    Model.Render(Device, Globals.LOD, True)
                End If
            End If
        End If
        ' The status bar text is refreshed every frame, from the camera values read after this
        ' frame's movement.
        Globals.bspMain.GameView.statBar.Panels(0).Text = Me.CameraPosition
        Globals.bspMain.GameView.statBar.Panels(1).Text = Me.CameraSpeed

        Device.EndScene()
        Device.Present()
    End Sub

    Public Property LookPosition() As Globals.Verts
        Get
            Return LastMousePos
        End Get
        Set(ByVal value As Globals.Verts)
            LastMousePos = value
        End Set
    End Property

    Public ReadOnly Property CameraPosition() As String
        Get
            Return "Camera Position: x: " + Camera.Position.X.ToString + "  y: " + Camera.Position.Y.ToString + "  z: " + Camera.Position.Z.ToString
        End Get
    End Property

    Public ReadOnly Property CameraSpeed() As String
        Get
            Return "Speed: " + Camera.Speed.ToString + "x"
        End Get
    End Property

    ''' <summary>
    ''' Runs its own draw loop until Return or grave is pressed; only Return leads to Interpret.
    ''' </summary>
    Public Sub Console()
        Command = ""
        Dim Discarded As Boolean = False
        ' Waiting for the opening grave to be released keeps that same press from ending the
        ' console at once.
        While KeyboardD.GetCurrentKeyboardState()(Key.Grave)
            'Wait until the key is released.
        End While
        While Not KeyboardD.GetCurrentKeyboardState()(Key.Grave)
            Device.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Drawing.Color.White, 1, 0)
            Device.BeginScene()
            '----------------------------------------------------------
            ConsoleFont.DrawText(Nothing, "Xapien: " + Command, 4, 4, Drawing.Color.Black)
            Dim PressedKey As Key
            ' Keys without their own case add their enum name, so pressing S, E and T builds
            ' "SET". Commands are therefore upper case, and Minus gives the underscore used in
            ' command names.
            For Each PressedKey In KeyboardD.GetPressedKeys
                Select Case PressedKey
                    Case Microsoft.DirectX.DirectInput.Key.Space
                        Command += " "
                    Case Microsoft.DirectX.DirectInput.Key.SemiColon : Command += ":"
                    Case Microsoft.DirectX.DirectInput.Key.Minus : Command += "_"
                    Case Microsoft.DirectX.DirectInput.Key.BackSpace
                        If Command.Length > 0 Then Command = Command.Remove(Command.Length - 1, 1)
                    Case Microsoft.DirectX.DirectInput.Key.D0 : Command += "0"
                    Case Microsoft.DirectX.DirectInput.Key.D1 : Command += "1"
                    Case Microsoft.DirectX.DirectInput.Key.D2 : Command += "2"
                    Case Microsoft.DirectX.DirectInput.Key.D3 : Command += "3"
                    Case Microsoft.DirectX.DirectInput.Key.D4 : Command += "4"
                    Case Microsoft.DirectX.DirectInput.Key.D5 : Command += "5"
                    Case Microsoft.DirectX.DirectInput.Key.D6 : Command += "6"
                    Case Microsoft.DirectX.DirectInput.Key.D7 : Command += "7"
                    Case Microsoft.DirectX.DirectInput.Key.D8 : Command += "8"
                    Case Microsoft.DirectX.DirectInput.Key.D9 : Command += "9"
                    Case Microsoft.DirectX.DirectInput.Key.Period : Command += "."
                    Case Microsoft.DirectX.DirectInput.Key.Comma : Command += ","
                    ' This ends and presents the open scene itself, because Exit While skips the
                    ' EndScene and Present at the bottom of the loop. Grave discards the command.
                    Case Microsoft.DirectX.DirectInput.Key.Return, Microsoft.DirectX.DirectInput.Key.Grave
                        Discarded = (PressedKey = Key.Grave)
                        Device.EndScene()
                        Device.Present()
                        Exit While
                    Case Microsoft.DirectX.DirectInput.Key.LeftShift, Microsoft.DirectX.DirectInput.Key.RightShift
                        'shift keys add nothing to the command.
                    Case Else
                        Command += [Enum].GetName(GetType(Key), PressedKey)
                End Select
            Next
            ' Blocking until every key is up means a held key is added once rather than once per
            ' loop.
            While KeyboardD.GetPressedKeys.Length
                'wait while some of the keys are still being pressed.
            End While
            '----------------------------------------------------------
            Device.EndScene()
            Device.Present()
        End While
        ' A grave still held at exit marks the command as discarded. This also covers leaving
        ' through the outer loop's grave check.
        While KeyboardD.GetCurrentKeyboardState()(Key.Grave)
            Discarded = True
        End While
        If Discarded = False Then Interpret()
    End Sub

    ''' <summary>
    ''' The first space-separated word picks the command, and the second word must be exactly TRUE
    ''' or FALSE; any other word changes nothing. With no second word, Split returns one element, so
    ''' index 1 throws and the error is shown. For example, "SET_CAMERA_SPEED 2.5" sets the speed to
    ''' 2.5 and echoes it.
    ''' </summary>
    Public Sub Interpret()
        Select Case Split(Command, " ")(0)
            Case "SET_CAMERA_SPEED"
                Try
                    Camera.Speed = CSng(Split(Command, " ")(1))
                    ConsoleMessage(CStr(Camera.Speed))
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "RASTERIZER_WIREFRAME"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.WireFrame
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Textured
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            ' Unlike most toggles, FALSE here selects Shaded rather than Textured.
            Case "RASTERIZER_ENVIRONMENT_DIFFUSE_TEXTURES"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.Textured
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Shaded
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "RASTERIZER_VERTEX"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.Point
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Textured
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "DEBUG_STRUCTURE"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.TexturedMesh
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Textured
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "SKY"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        RenderSky = True
                    ElseIf Indicator = "FALSE" Then
                        RenderSky = False
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "RASTERIZER_SHADED"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.Shaded
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Textured
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            Case "RASTERIZER_SHADED_WIREFRAME"
                Try
                    Dim Indicator As String = Split(Command, " ")(1)
                    If Indicator = "TRUE" Then
                        FillMode = RenderMode.ShadedWireframe
                    ElseIf Indicator = "FALSE" Then
                        FillMode = RenderMode.Textured
                    End If
                Catch E As Exception
                    ConsoleMessage("###ERROR: " + E.Message)
                    Exit Sub
                End Try
            ' An empty command splits into one empty string, so this message is shown with a blank
            ' name.
            Case Else
                ConsoleMessage("Requested function " + Split(Command, " ")(0) + " cannot be executed at this time.")
        End Select
    End Sub

    ''' <summary>
    ''' Render sees NewMessage on its next frame and resets the fade, so the text appears at full
    ''' opacity.
    ''' </summary>
    Public Sub ConsoleMessage(ByVal Text As String)
        NewMessage = True
        Message = Text
    End Sub

End Class
