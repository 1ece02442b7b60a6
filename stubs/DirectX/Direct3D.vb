' A plain stand-in for Managed DirectX (namespace Microsoft.DirectX.Direct3D), written for this project.
' It renders no geometry: the device records its draw calls and, on Present, paints the clear colour and texts with GDI+.
Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware = 1 : Reference = 2 : Software = 3
    End Enum
    Public Enum CreateFlags
        SoftwareVertexProcessing = &H20 : HardwareVertexProcessing = &H40
    End Enum
    Public Enum SwapEffect
        Discard = 1 : Flip = 2 : Copy = 3
    End Enum
    Public Enum DepthFormat
        D16 = 80
    End Enum
    Public Enum Cull
        None = 1 : Clockwise = 2 : CounterClockwise = 3
    End Enum
    Public Enum FogMode
        None = 0 : Exp : Exp2 : Linear
    End Enum
    <Flags> Public Enum ClearFlags
        Target = 1 : ZBuffer = 2 : Stencil = 4
    End Enum
    Public Enum FillMode
        Point = 1 : WireFrame = 2 : Solid = 3
    End Enum
    Public Enum PrimitiveType
        PointList = 1 : LineList : LineStrip : TriangleList : TriangleStrip : TriangleFan
    End Enum
    Public Enum SamplerStageStates
        AddressU = 1 : AddressV = 2 : AddressW = 3
    End Enum
    Public Enum TextureAddress
        Wrap = 1 : Mirror : Clamp : Border
    End Enum
    Public Enum TextureOperation
        Disable = 1 : SelectArg1 : SelectArg2 : Modulate
    End Enum
    Public Enum TextureArgument
        Diffuse = 0 : Current = 1 : TextureColor = 2
    End Enum
    <Flags> Public Enum VertexFormats
        None = 0 : Position = 2 : Diffuse = &H40 : Texture1 = &H100
    End Enum
    <Flags> Public Enum Usage
        None = 0 : [WriteOnly] = 8
    End Enum
    Public Enum Pool
        [Default] = 0 : Managed = 1 : SystemMemory = 2
    End Enum
    Public Enum LockFlags
        None = 0
    End Enum
    Public Enum Format
        Unknown = 0 : A8R8G8B8 = 21 : X8R8G8B8 = 22 : R5G6B5 = 23 : A1R5G5B5 = 25 : A4R4G4B4 = 26
        A8 = 28 : P8 = 41 : L8 = 50 : A8L8 = 51
        Dxt1 = &H31545844 : Dxt3 = &H33545844 : Dxt5 = &H35545844
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Class CustomVertex
        Public Structure PositionTextured
            Public X, Y, Z, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Texture1
            Public Sub New(x As Single, y As Single, z As Single, tu As Single, tv As Single)
                Me.X = x : Me.Y = y : Me.Z = z : Me.Tu = tu : Me.Tv = tv
            End Sub
        End Structure
        Public Structure PositionColored
            Public X, Y, Z As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Diffuse
        End Structure
    End Class

    Public Class Sprite
    End Class
    Public Class Mesh
    End Class
    Public Structure Material
        Public Diffuse As Color
    End Structure

    Public Structure SurfaceDescription
        Public Width, Height As Integer
        Public Format As Format
    End Structure

    Public Class BaseTexture
    End Class

    Public Class Texture
        Inherits BaseTexture
        Private ReadOnly desc As SurfaceDescription
        Private ReadOnly bits As New GraphicsStream ' level 0

        ''' <summary>
        ''' Only width, height and format are kept; numLevels, usage, pool and the device are
        ''' ignored, so any size or format is accepted, where Direct3D refuses ones the device
        ''' cannot create.
        ''' </summary>
        Public Sub New(device As Device, width As Integer, height As Integer, numLevels As Integer, usage As Usage, format As Format, pool As Pool)
            desc = New SurfaceDescription With {.Width = width, .Height = height, .Format = format}
        End Sub
        Public Function GetLevelDescription(level As Integer) As SurfaceDescription
            Return New SurfaceDescription With {.Width = Math.Max(1, desc.Width >> level), .Height = Math.Max(1, desc.Height >> level), .Format = desc.Format}
        End Function
        ''' <summary>
        ''' The level is ignored: every lock returns the one stream, rewound to its start, and
        ''' UnlockRectangle does nothing, where Direct3D locks the surface of the level asked for.
        ''' </summary>
        Public Function LockRectangle(level As Integer, flags As LockFlags) As GraphicsStream
            bits.Position = 0
            Return bits
        End Function
        Public Sub UnlockRectangle(level As Integer)
        End Sub
    End Class

    ' A buffer holds the array that Lock returns; a Default-pool one raises Created on each reset.
    Public MustInherit Class Resource
        Private ReadOnly data As Array
        Public Event Created As EventHandler

        Protected Sub New(elementType As Type, count As Integer, device As Device, pool As Pool)
            data = Array.CreateInstance(elementType, count)
            If pool = Pool.Default Then device.DefaultPoolBuffers.Add(AddressOf RaiseCreated)
        End Sub
        ''' <summary>
        ''' The offset and flags are ignored: every lock returns the same whole array from its first
        ''' element, where Direct3D locks from the offset given.
        ''' </summary>
        Public Function Lock(offsetToLock As Integer, flags As LockFlags) As Array
            Return data
        End Function
        Public Sub Unlock()
        End Sub
        Friend Sub RaiseCreated()
            RaiseEvent Created(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class VertexBuffer
        Inherits Resource
        Public Sub New(vertexType As Type, numVerts As Integer, device As Device, usage As Usage, vertexFormat As VertexFormats, pool As Pool)
            MyBase.New(vertexType, numVerts, device, pool)
        End Sub
    End Class

    Public Class IndexBuffer
        Inherits Resource
        Public Sub New(indexType As Type, numIndices As Integer, device As Device, usage As Usage, pool As Pool)
            MyBase.New(indexType, numIndices, device, pool)
        End Sub
    End Class

    Public Class RenderStates
        Public Property CullMode As Cull
        Public Property ZBufferEnable As Boolean
        Public Property Lighting As Boolean
        Public Property FogColor As Color
        Public Property FogDensity As Single
        Public Property FogStart As Single
        Public Property FogEnd As Single
        Public Property FogTableMode As FogMode
        Public Property FogEnable As Boolean
        Public Property Ambient As Color
        Public Property FillMode As FillMode
    End Class

    Public Class Transforms
        Public Property World As Matrix = Matrix.Identity
        Public Property View As Matrix = Matrix.Identity
        Public Property Projection As Matrix = Matrix.Identity
    End Class

    Public Class TextureStage
        Public Property TextureCoordinateIndex As Integer
        Public Property ColorOperation As TextureOperation
        Public Property ColorArgument1 As TextureArgument
        Public Property ColorArgument2 As TextureArgument
    End Class

    Public Class TextureStates
        Private ReadOnly stages As New Dictionary(Of Integer, TextureStage)
        Default Public ReadOnly Property Item(stage As Integer) As TextureStage
            Get
                If Not stages.ContainsKey(stage) Then stages(stage) = New TextureStage
                Return stages(stage)
            End Get
        End Property
    End Class

    Public Class DrawCall
        Public PrimitiveType As PrimitiveType
        Public BaseVertex, MinVertexIndex, NumVertices, StartIndex, PrimitiveCount As Integer
        Public FillMode As FillMode
        Public FogEnable As Boolean
        Public Texture As BaseTexture
        Public VertexBuffer As VertexBuffer
        Public IndexBuffer As IndexBuffer
        Public VertexFormat As VertexFormats
        Public World As Matrix
    End Class

    Public Class DrawnText
        Public Text As String
        Public X, Y As Integer
        Public Color As Color
        Public Font As System.Drawing.Font
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly window As Control
        Private ReadOnly textures As New Dictionary(Of Integer, BaseTexture)
        Private ReadOnly streams As New Dictionary(Of Integer, VertexBuffer)
        Private ReadOnly samplers As New Dictionary(Of Integer, TextureAddress)
        Friend ReadOnly DefaultPoolBuffers As New List(Of Action)

        Public ReadOnly Property RenderState As RenderStates = New RenderStates
        Public ReadOnly Property Transform As Transforms = New Transforms
        Public ReadOnly Property TextureState As TextureStates = New TextureStates
        Public Property Indices As IndexBuffer
        Public Property VertexFormat As VertexFormats
        Public Property ClearColor As Color
        Public ReadOnly Property DrawCalls As List(Of DrawCall) = New List(Of DrawCall)
        Public ReadOnly Property Texts As List(Of DrawnText) = New List(Of DrawnText)

        Public ReadOnly DeviceType As DeviceType
        Public Event DeviceReset As EventHandler
        Public Event DeviceResizing As ComponentModel.CancelEventHandler

        ''' <summary>
        ''' The adapter, behaviour flags and presentation parameters are ignored and nothing is
        ''' checked, so creating a device here never fails as Direct3D's can.
        ''' </summary>
        Public Sub New(adapter As Integer, deviceType As DeviceType, renderWindow As Control, behaviorFlags As CreateFlags, presentationParameters As PresentParameters())
            window = renderWindow
            Me.DeviceType = deviceType
            AddHandler window.Resize, AddressOf WindowResized
        End Sub

        Private Sub WindowResized(sender As Object, e As EventArgs)
            Dim c As New ComponentModel.CancelEventArgs
            RaiseEvent DeviceResizing(Me, c)
            If Not c.Cancel Then Reset()
        End Sub

        ''' <summary>
        ''' The parameters are ignored: a reset only raises DeviceReset and then Created on each
        ''' Default-pool buffer, where Direct3D rebuilds its back buffer from them.
        ''' </summary>
        Public Sub Reset(ParamArray presentationParameters() As PresentParameters)
            RaiseEvent DeviceReset(Me, EventArgs.Empty)
            For Each raiseCreated In DefaultPoolBuffers
                raiseCreated()
            Next
        End Sub

        Public Sub SetSamplerState(stage As Integer, state As SamplerStageStates, value As TextureAddress)
            samplers(stage * 16 + state) = value
        End Sub

        Public Sub SetTexture(stage As Integer, texture As BaseTexture)
            textures(stage) = texture
        End Sub
        Public Function GetTexture(stage As Integer) As BaseTexture
            Return If(textures.ContainsKey(stage), textures(stage), Nothing)
        End Function

        Public Sub SetStreamSource(streamNumber As Integer, streamData As VertexBuffer, offsetInBytes As Integer)
            streams(streamNumber) = streamData
        End Sub
        Public Function StreamSource(streamNumber As Integer) As VertexBuffer
            Return If(streams.ContainsKey(streamNumber), streams(streamNumber), Nothing)
        End Function

        ''' <summary>
        ''' Only the colour is kept, for Present to paint, so only the last Clear before Present
        ''' shows; the flags, depth and stencil are ignored, where Direct3D clears the target, depth
        ''' and stencil that the flags name.
        ''' </summary>
        Public Sub Clear(flags As ClearFlags, color As Color, zdepth As Single, stencil As Integer)
            ClearColor = color
        End Sub

        Public Sub BeginScene()
            DrawCalls.Clear()
            Texts.Clear()
        End Sub
        Public Sub EndScene()
        End Sub

        Public Sub Present()
            If Not window.IsHandleCreated OrElse window.IsDisposed Then Return
            Using g = window.CreateGraphics()
                g.Clear(ClearColor)
                For Each t In Texts
                    Using b As New SolidBrush(t.Color)
                        g.DrawString(t.Text, t.Font, b, t.X, t.Y)
                    End Using
                Next
            End Using
            ' Mono's Windows Forms sends its X requests from its message loop; the console draws
            ' frames with none running, so they are sent here, and the server is waited for.
            Dim X11 As Type = Type.GetType("System.Windows.Forms.XplatUIX11, System.Windows.Forms, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089")
            If Not X11 Is Nothing Then XSync(CType(X11.GetField("DisplayHandle", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Static).GetValue(Nothing), IntPtr), False)
            ' As a device that waits for the display's refresh, Present returns no sooner than
            ' 1/60 s after the previous one returned.
            Dim wait As Integer = CInt(Math.Ceiling(1000 / 60 - sincePresent.Elapsed.TotalMilliseconds))
            If wait > 0 Then Threading.Thread.Sleep(wait)
            sincePresent.Restart()
        End Sub

        Private ReadOnly sincePresent As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()

        Private Declare Function XSync Lib "libX11" (display As IntPtr, discard As Boolean) As Integer

        Public Sub DrawIndexedPrimitives(primitiveType As PrimitiveType, baseVertex As Integer, minVertexIndex As Integer, numVertices As Integer, startIndex As Integer, primCount As Integer)
            DrawCalls.Add(New DrawCall With {
                .PrimitiveType = primitiveType, .BaseVertex = baseVertex, .MinVertexIndex = minVertexIndex,
                .NumVertices = numVertices, .StartIndex = startIndex, .PrimitiveCount = primCount,
                .FillMode = RenderState.FillMode, .FogEnable = RenderState.FogEnable, .Texture = GetTexture(0),
                .VertexBuffer = StreamSource(0), .IndexBuffer = Indices, .VertexFormat = VertexFormat, .World = Transform.World})
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler window.Resize, AddressOf WindowResized
        End Sub
    End Class

    Public Class Font
        Private ReadOnly device As Device
        Private ReadOnly gdiFont As System.Drawing.Font

        Public Sub New(device As Device, font As System.Drawing.Font)
            Me.device = device
            gdiFont = font
        End Sub

        ''' <summary>
        ''' Always returns 0, and the sprite is ignored, where Direct3D's Font.DrawText returns the
        ''' height of the text drawn.
        ''' </summary>
        Public Function DrawText(sprite As Sprite, text As String, x As Integer, y As Integer, color As Color) As Integer
            device.Texts.Add(New DrawnText With {.Text = text, .X = x, .Y = y, .Color = color, .Font = gdiFont})
            Return 0
        End Function
    End Class

End Namespace
