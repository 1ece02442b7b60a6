' Hosts a Direct3D view in an MDI child form. On load it reads the video mode from
' Data\Options.ini, acquires the keyboard, creates a surround-sound device and a windowed Direct3D
' device, then builds a XapienRasterizer from them and copies its camera matrices onto the device.
' Paint, key, mouse, click and resize events ask the rasterizer to render again once it exists.
' Menu handlers switch between BSP and model display, set a detail level and rebuild a menu of
' model parts and their permutations. Closing releases input, then sound, then video.
Option Explicit On 

Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX

Public Class frmRender
    Inherits System.Windows.Forms.Form
#Region " Variables "
    Public VideoD As Direct3D.Device
    Dim SoundD As DirectSound.Device
    Dim InputD As DirectInput.Device

    ''' <summary>
    ''' These numbers must equal the Direct3D.DeviceType values, because the device constructor
    ''' casts VideoMode straight to that type.
    ''' </summary>
    Enum VideoModeList
        HardwareRasterizer = 1
        ReferenceRasterizer = 2
        SoftwareRasterizer = 3
    End Enum
    Dim VideoMode As VideoModeList
    Public Rasterizer As XapienRasterizer
#End Region

    Private Sub frmRender_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Each line of Options.ini is split at spaces into a key and a value, and only the key
        ' VideoMode is used. Its value is parsed by member name, so "VideoMode
        ' ReferenceRasterizer" gives 2. Reading stops after the first line whose first word is
        ' empty, such as a blank line.
        Dim sR As New System.IO.StreamReader(Application.StartupPath & "\Data\Options.ini")
        Dim TempStr As String()
        Do
            TempStr = Split(sR.ReadLine, " ")
            Select Case TempStr(0)
                Case "VideoMode"
                    VideoMode = CType([Enum].Parse(GetType(frmRender.VideoModeList), TempStr(1)), VideoModeList)
            End Select
        Loop While TempStr(0) <> ""
        TempStr = Nothing
        sR.Close()
        sR = Nothing
        ' The keyboard device is created and acquired before sound and video, and it is handed to
        ' the rasterizer later.
        InputD = New DirectInput.Device(SystemGuid.Keyboard)
        InputD.Acquire()
        SoundD = New DirectSound.Device()
        Dim TempSpeaker As New DirectSound.Speakers
        TempSpeaker.Surround = True
        SoundD.SpeakerConfig = TempSpeaker
        TempSpeaker = Nothing
        Try
            ' The depth buffer is created automatically as a 16-bit format, which DeviceReset
            ' relies on when it enables the Z buffer.
            Dim TempPresentParameters As New PresentParameters
            TempPresentParameters.Windowed = True
            TempPresentParameters.SwapEffect = SwapEffect.Discard
            TempPresentParameters.EnableAutoDepthStencil = True
            TempPresentParameters.AutoDepthStencilFormat = DepthFormat.D16
            ' This uses adapter 0 and renders into this form with software vertex processing. The
            ' device type comes from the VideoMode read from the options file.
            VideoD = New Direct3D.Device(0, CType(VideoMode, Direct3D.DeviceType), Me, CreateFlags.SoftwareVertexProcessing, New PresentParameters() {TempPresentParameters})
            AddHandler VideoD.DeviceReset, AddressOf DeviceReset

            ' The DeviceReset event only fires on later resets, so the render states are applied
            ' once here by hand. Rasterizer is still Nothing at this point, so the camera copy
            ' inside DeviceReset fails quietly in its Try. For that reason the transforms are set
            ' again after the rasterizer is built.
            DeviceReset(VideoD, Nothing)

            ' This is registered after the first manual reset, so that automatic resizing is
            ' cancelled while the parent window is minimized.
            AddHandler VideoD.DeviceResizing, AddressOf DeviceResize
        Catch ex As DirectXException
            MsgBox("DirectX initialization failed.", MsgBoxStyle.Critical, "Fatal Error")
            Application.Exit()
            Exit Sub
        End Try
        Try
            ' The rasterizer receives this form and all three devices. Its camera World and
            ' Projection matrices then become the device transforms.
            Rasterizer = New XapienRasterizer(Me, VideoD, SoundD, InputD, Map)
            VideoD.Transform.World = Rasterizer.Camera.World
            VideoD.Transform.Projection = Rasterizer.Camera.Projection
        Catch ex As Exception
            MsgBox("Rasterizer initialization failed.", MsgBoxStyle.Critical, "Fatal Error")
            Application.Exit()
            Exit Sub
        End Try
    End Sub
    Private Sub frmRender_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' The rasterizer reference is dropped first, then the keyboard is unacquired before it is
        ' disposed, then sound and video are released.
        Rasterizer = Nothing
        InputD.Unacquire()
        InputD.Dispose()
        InputD = Nothing

        SoundD.Dispose()
        SoundD = Nothing

        ' VideoD can be Nothing here if device creation failed on load.
        If Not VideoD Is Nothing Then VideoD.Dispose()
        VideoD = Nothing
    End Sub

    Public Sub DeviceReset(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Render states are set only when the MDI parent is not minimized, so this form must have
        ' an MdiParent whenever a reset happens.
        If Not Me.MdiParent.WindowState = FormWindowState.Minimized Then
            Dim TempDevice As Direct3D.Device = CType(sender, Direct3D.Device)
            With TempDevice
                ' Clockwise triangles are culled, depth testing is on, and with lighting off
                ' Direct3D uses vertex colours unchanged.
                .RenderState.CullMode = Cull.Clockwise
                .RenderState.ZBufferEnable = True
                .RenderState.Lighting = False
                ' This copy fails harmlessly before the rasterizer exists. Any error is swallowed
                ' so that the reset itself still completes.
                Try
                    .Transform.World = Rasterizer.Camera.World
                    .Transform.Projection = Rasterizer.Camera.Projection
                Catch
                End Try
            End With
        End If
    End Sub
    Public Sub DeviceResize(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Cancelling stops the device from resizing its back buffer to the tiny client area of a
        ' minimized parent.
        If Me.MdiParent.WindowState = FormWindowState.Minimized Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmRender_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        ' Paint, KeyDown and Click all just redraw, and each one first checks that load finished
        ' building the rasterizer.
        If Rasterizer Is Nothing = False Then
            Rasterizer.Render()
        End If
    End Sub
    Private Sub frmRender_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If Rasterizer Is Nothing = False Then
            Rasterizer.Render()
        End If
    End Sub

    Private Sub frmRender_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' The look position changes only while the middle button is held, or while left and right
        ' are held together. The combined flag must match exactly, so left alone does nothing.
        If e.Button = MouseButtons.Middle Or e.Button = (MouseButtons.Left Or MouseButtons.Right) Then
            If Rasterizer Is Nothing = False Then
                Dim temp As New Verts
                temp.X = e.X
                temp.Y = e.Y
                temp.Z = e.Delta
                Rasterizer.LookPosition = temp
            End If
        End If
        ' Every mouse move redraws, whatever buttons are pressed.
        If Rasterizer Is Nothing = False Then
            Rasterizer.Render()
        End If
    End Sub

    Private Sub frmRender_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Not Rasterizer Is Nothing Then
            ' The form is passed to the rasterizer again before redrawing at the new size.
            Rasterizer.Parent = Me
            Rasterizer.Render()
        End If
    End Sub
    Private Sub frmRender_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        If Rasterizer Is Nothing = False Then
            ' Taking focus on click lets later KeyDown events reach this form.
            Me.Focus()
            Rasterizer.Render()
        End If
    End Sub

    ''' <summary>
    ''' BSP mode clears every check mark and hides the Render menu. With RenderModel False, SetModel
    ''' then only empties that menu. Unlike the other handlers, the menu handlers call Rasterizer
    ''' without checking it for Nothing.
    ''' </summary>
    Private Sub mnuBSP_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuBSP.Activate
        mnuModel.Checked = False
        mnuBSP.Checked = True
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = False
        RenderModel = False
        mnuRender.Visible = False
        SetModel()
        Rasterizer.Render()
    End Sub
    ''' <summary>
    ''' Choosing Model alone defaults to the SuperHigh level, so both Model and SuperHigh are
    ''' checked.
    ''' </summary>
    Private Sub mnuModel_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuModel.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = True
        LOD = Model.LOD_Class.SuperHigh
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    ''' <summary>
    ''' Each level handler checks Model and its own level, unchecks the rest, stores the matching
    ''' LOD value and rebuilds the Render menu.
    ''' </summary>
    Private Sub mnuCrap_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCrap.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = True
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = False
        LOD = Model.LOD_Class.Crap
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    Private Sub mnuSuperLow_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSuperLow.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = True
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = False
        LOD = Model.LOD_Class.SuperLow
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    Private Sub mnuLow_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuLow.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = True
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = False
        LOD = Model.LOD_Class.Low
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    Private Sub mnuMedium_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuMedium.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = True
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = False
        LOD = Model.LOD_Class.Medium
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    Private Sub mnuHigh_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuHigh.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = True
        mnuSuperHigh.Checked = False
        LOD = Model.LOD_Class.High
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    Private Sub mnuSuperHigh_Activate(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSuperHigh.Activate
        mnuModel.Checked = True
        mnuBSP.Checked = False
        mnuCrap.Checked = False
        mnuSuperLow.Checked = False
        mnuLow.Checked = False
        mnuMedium.Checked = False
        mnuHigh.Checked = False
        mnuSuperHigh.Checked = True
        LOD = Model.LOD_Class.SuperHigh
        RenderModel = True
        mnuRender.Visible = True
        SetModel()
        Rasterizer.Render()
    End Sub
    ''' <summary>
    ''' This does nothing when no model is loaded. Otherwise it builds one Render entry per Details
    ''' item, named by its ScriptName, with one sub-entry per permutation and the first one checked.
    ''' For example, two details with 3 and 1 permutations give 2 entries, 4 sub-entries and 2 check
    ''' marks.
    ''' </summary>
    Public Sub SetModel()
        If Not Rasterizer.Model Is Nothing Then
            If RenderModel Then
                mnuRender.Items.Clear()
                For j As Integer = 0 To Rasterizer.Model.Details.Length - 1
                    Dim menuBTN As New TD.SandBar.MenuButtonItem
                    menuBTN.Text = Rasterizer.Model.Details(j).ScriptName
                    For i As Integer = 0 To Rasterizer.Model.Details(j).Permutations.Length - 1
                        Dim subBTN As New TD.SandBar.MenuButtonItem
                        If i = 0 Then
                            subBTN.Checked = True
                        End If
                        subBTN.Text = Rasterizer.Model.Details(j).Permutations(i).ScriptName
                        ' Every permutation item shares MenuClick, which keeps a single check mark
                        ' per detail.
                        AddHandler subBTN.Activate, AddressOf MenuClick
                        menuBTN.Items.Add(subBTN)
                    Next
                    mnuRender.Items.Add(menuBTN)
                Next
            Else
                mnuRender.Items.Clear()
            End If
        End If
    End Sub
    ''' <summary>
    ''' This unchecks every sibling under the same parent entry and then checks the clicked one, so
    ''' each detail has exactly one chosen permutation before the redraw.
    ''' </summary>
    Public Sub MenuClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim tempBtn As TD.SandBar.MenuButtonItem = CType(sender, TD.SandBar.MenuButtonItem)
        For index As Integer = 0 To tempBtn.Parent.Items.Count - 1
            tempBtn.Parent.Items(index).Checked = False
        Next
        tempBtn.Checked = True
        Rasterizer.Render()
    End Sub
End Class
