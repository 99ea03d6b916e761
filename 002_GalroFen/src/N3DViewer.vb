' Hosts an N3Dv1 viewport in a user control and draws its scene in one of two ways: in software
' onto a picture box, or through Managed DirectX directly onto the control. Setting Camera binds
' the viewport and the camera's scene, fills the camera list and hooks scene additions. Render
' then calls Rendering, which has the viewport rasterise. In software mode its image is copied to
' the picture box; in Direct3D mode the 2D Gouraud triangles it leaves are uploaded to a vertex
' buffer and presented. Mouse, wheel, key and viewport instance events are forwarded as the
' control's own events, with a drag state kept between a selection and the next mouse up. In
' real-time mode an Application.Idle handler renders repeatedly while no window messages are
' pending, and a shared global lets only one viewer own that mode at a time.
#Region " Imports "

Imports N3Dv1

#End Region

Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Partial Public Class N3DViewer

    ''' <summary>
    ''' Win32 PeekMessage is imported so AppIsIdle can ask whether a message is waiting in the
    ''' thread's queue. The unmanaged-code permission check is suppressed because the idle loop
    ''' calls it once per frame.
    ''' </summary>
    <Runtime.InteropServices.DllImport("User32.dll", EntryPoint:="PeekMessageA", ExactSpelling:=True, CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True), _
     Security.SuppressUnmanagedCodeSecurity()> _
    Public Shared Function PeekMessage(ByRef msg As MessageStruct, _
    ByVal hWnd As IntPtr, ByVal messageFilterMin As Int32, _
       ByVal messageFilterMax As Int32, ByVal flags As Int32) _
      As Int32
    End Function


    ''' <summary>
    ''' PeekMessage fills this buffer, but AppIsIdle reads only the return value, so the fields are
    ''' never examined.
    ''' </summary>
    Public Structure MessageStruct
        Public HWnd As IntPtr
        Public Msg As Message
        Public WParam As IntPtr
        Public LParam As IntPtr
        Public Time As Int32
        Public P As Point
    End Structure

    ''' <summary>
    ''' The numeric values follow the order of cmbRenderType's items, because the combo handler
    ''' assigns SelectedIndex straight to m_RenderType. PixelShade is the one mode that always
    ''' renders in software, even when DirectX is on.
    ''' </summary>
    Public Enum Type_RenderType As Integer
        Wireframe = 0
        FastShade = 1
        VertexShade = 2
        PixelShade = 3
    End Enum

    ''' <summary>
    ''' Set while the camera property or the camera list is being changed, so the combo's
    ''' SelectedIndexChanged handler ignores the index changes these make instead of switching
    ''' camera again.
    ''' </summary>
    Private m_InitializingCamera As Boolean = False
    Private m_Disposed As Boolean = False
    ''' <summary>
    ''' While True, Rendering returns at once. The constructor holds it until the controls are set
    ''' up, and LockAutoRender exposes it so a host can make several changes without a render after
    ''' each.
    ''' </summary>
    Private m_InitializingControls As Boolean = True

    Private WithEvents m_Scene As N3Dv1.Scene
    ''' <summary>
    ''' Created without a camera; the Camera property supplies one, and the viewport's events are
    ''' forwarded by the handlers further down.
    ''' </summary>
    Private WithEvents m_ViewPort As New N3Dv1.ViewPort(Nothing)

    Private m_bHitTest As Boolean = False
    ''' <summary>
    ''' Drag state: set when the viewport reports a selection, cleared by the next mouse up, and
    ''' checked by mouse move to raise InstanceSelectedMove.
    ''' </summary>
    Private m_bAction As Boolean = False

    Private m_RenderType As Type_RenderType
    Private m_AA As Boolean
    Private m_ZBuffer As Boolean
    Private m_ABuffer As Boolean
    Private m_SimpleMaterial As Boolean
    Private m_ZoomByWheel As Boolean
    Private m_OldMousePos As Point
    ''' <summary>
    ''' Paired lookups rebuilt by LoadCameras. The first maps a camera's hash code text to its combo
    ''' index; the second maps the combo index text back to the hash code text.
    ''' </summary>
    Private m_colCamerasComboIndex As Collection
    Private m_colCamerasComboHash As Collection

    ''' <summary>
    ''' Set once the control is disposed, so the real-time idle loop stops.
    ''' </summary>
    Private m_bExit As Boolean
    ''' <summary>
    ''' Counts Rendering calls; TimerFPS shows and resets it on each tick.
    ''' </summary>
    Private m_FPS As Integer
    Private m_RealTime As Boolean

    ''' <summary>
    ''' DirectX as requested. It takes effect only when the render type is not PixelShade, so every
    ''' drawing path tests both.
    ''' </summary>
    Private m_bDirectX As Boolean
    Private m_bDXZBuffer As Boolean

    ''' <summary>
    ''' Held as Object and cast to Device where used; Nothing whenever Direct3D is not running.
    ''' </summary>
    Private m_device As Object
    Private m_presentParameters As Object
    ''' <summary>
    ''' Screen-space vertices built each frame from the viewport's triangles, three per triangle,
    ''' together with the vertex buffer they are copied into.
    ''' </summary>
    Private m_list() As CustomVertex.TransformedColored
    Private m_vb As VertexBuffer
    ''' <summary>
    ''' Device limit on primitives per draw call, read when the device is created and used by
    ''' RenderDirectX to split large draws.
    ''' </summary>
    Private m_MaxPrimitives As Integer
    Private m_bDirectXCapable As Boolean = False
    Private m_bDXFullScreen As Boolean
    Private m_OldScreenMode As FormWindowState

    Public Event SceneChanged()
    Public Event CameraChanged()
    Public Event InstanceSelected(ByVal sender As Object, ByVal instance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceUnSelected()

    Public Event onSelection()
    Public Event onRender()
    Public Event InstanceSelectedMove(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event InstanceSelectedStop(ByVal sender As Object)    '<------ usare solo per variabili (quando si muove una variabile inserendo un valore)

    Public Event InstanceMouseEnter(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseLeave(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseMove(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseClick(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseDoubleClick(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs)

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' The options panel sits above the top edge with only 5 pixels showing. Hovering drops it
        ' to Top 0, and Timer1 hides it again.
        With pnlOptions
            .Top = 5 - .Height
            .BackColor = Color.White
        End With

        Dim objControl As Control

        ' Child controls get the same hover and leave handlers, so moving over them keeps the
        ' panel open.
        For Each objControl In pnlOptions.Controls
            AddHandler objControl.MouseHover, AddressOf AllMouseHover
            AddHandler objControl.MouseLeave, AddressOf AllMouseLeave
        Next objControl

        ' With user painting done in WM_PAINT and an empty OnPaintBackground, nothing erases what
        ' is drawn or presented on the control.
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)

        m_AA = False
        m_ZBuffer = False
        m_ABuffer = False

        m_RenderType = Type_RenderType.Wireframe
        ' This fires cmbRenderType_SelectedIndexChanged, whose Render call does nothing yet
        ' because m_InitializingControls is still True.
        cmbRenderType.SelectedIndex = Type_RenderType.Wireframe

        m_bDirectX = False
        m_bDXZBuffer = True
        m_SimpleMaterial = False

        m_bExit = False
        m_FPS = 0
        m_RealTime = False
        m_ZoomByWheel = True
        m_bDXFullScreen = False

        ' From here on Render works; with no camera yet, Rendering only raises onRender.
        m_InitializingControls = False

        Me.Render()

        ' Mouse move on the picture box is wired here rather than through a Handles clause.
        AddHandler PictureBox1.MouseMove, AddressOf PictureBox1_MouseMove
    End Sub

    ''' <summary>
    ''' Detaches the camera, switches Direct3D off (releasing its device if it was drawing) and
    ''' restores the Direct3D z-buffer default. Failures come back wrapped in an N3D exception.
    ''' </summary>
    Public Overridable Sub Clear()
        Try
            Me.m_ViewPort.Camera = Nothing
            Me.DirectX = False
            Me.m_bDXZBuffer = True
        Catch ex As Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try
    End Sub

    Public Property Camera() As N3Dv1.N3DInstance.BaseCamera
        Get
            Return Me.m_ViewPort.Camera
        End Get
        Set(ByVal Value As N3Dv1.N3DInstance.BaseCamera)
            ' A camera must belong to a scene, since its Parent's Parent is taken as the scene. A
            ' camera without a parent is refused with N3DCameraNotInSceneException, which the
            ' Catch wraps again.
            Try
                Me.m_InitializingCamera = True

                If Not Value Is Nothing Then

                    If Value.Parent Is Nothing Then
                        Throw New N3DCameraNotInSceneException()
                    End If

                    Me.m_ViewPort.Camera = Value
                    Me.m_Scene = Me.m_ViewPort.Camera.Parent.Parent()
                    ' The zoom track bar mirrors the camera's zoom; a TrackBar throws if assigned
                    ' a value outside its range.
                    Me.tbZoom.Value = Me.m_ViewPort.Camera.Zoom
                    ' Rebinds the viewport's output to the picture box at its current size; the
                    ' last argument is the same flag chkABuffer passes.
                    Me.m_ViewPort.SetScreen(Me.PictureBox1.CreateGraphics, 0, 0, False)
                    ' Reassigned so the viewport's event source matches the surface currently
                    ' drawn on.
                    Me.HitTest = m_bHitTest

                    ' Cameras added to the scene later reach DelegateAddNewItem, which refreshes
                    ' the combo.
                    AddHandler Me.m_Scene.AllInstances.onAddNewItem, AddressOf Me.DelegateAddNewItem
                    Call LoadCameras()
                    RaiseEvent CameraChanged()
                Else
                    ' With no camera the combo selection is cleared, and m_InitializingCamera
                    ' keeps that change from triggering a camera switch.
                    Me.m_ViewPort.Camera = Nothing
                    Me.cmbCameras.SelectedIndex = -1
                End If

                Me.m_InitializingCamera = False

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Set
    End Property

    Public ReadOnly Property ViewPort() As N3Dv1.ViewPort
        Get
            Return Me.m_ViewPort
        End Get
    End Property

    ''' <summary>
    ''' Hit testing needs mouse events from whichever surface is visible: the control itself when
    ''' Direct3D draws on it, otherwise the picture box. Turning it off leaves the viewport with no
    ''' event source.
    ''' </summary>
    Public Property HitTest() As Boolean
        Get
            Return m_bHitTest
        End Get
        Set(ByVal Value As Boolean)
            m_bHitTest = Value
            Me.Cursor = Cursors.Default
            If m_bHitTest Then
                If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
                    m_ViewPort.EventControl = Me
                Else
                    m_ViewPort.EventControl = PictureBox1
                End If
            Else
                m_ViewPort.EventControl = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' True while the picture box has focus, which the picture box's mouse down handler gives it.
    ''' </summary>
    Public ReadOnly Property [Selected]() As Boolean
        Get
            Return PictureBox1.Focused()
        End Get
    End Property

    Public Property DirectX() As Boolean
        Get
            Return m_bDirectX
        End Get
        Set(ByVal Value As Boolean)
            Try
                ' Hiding the picture box exposes the control's own surface, which the new device
                ' presents to. In PixelShade mode this branch is skipped and software drawing
                ' continues even when Value is True.
                If Value And m_RenderType <> Type_RenderType.PixelShade Then
                    PictureBox1.Visible = False
                    InitDirectX()
                Else
                    ' Tear-down happens only when Direct3D was actually drawing, which the hidden
                    ' picture box shows.
                    If PictureBox1.Visible = False And m_bDirectX = True Then
                        PictureBox1.Visible = True
                        ClearDirectX()
                    End If
                End If

                ' The flag is stored even in PixelShade mode, so a later change of render type can
                ' bring Direct3D up by reassigning this property.
                m_bDirectX = Value
                HitTest = m_bHitTest
            Catch ex As Exception
                ' Errors, including the N3D-wrapped Direct3D failures from InitDirectX, are shown
                ' rather than thrown, and m_bDirectX then keeps its previous value.
                MsgBox(ex.Message)
            End Try

        End Set
    End Property

    Public Property DXZBuffer() As Boolean
        Get
            Return m_bDXZBuffer
        End Get
        Set(ByVal Value As Boolean)
            ' Changing the depth buffer needs new present parameters, so a running device is
            ' rebuilt through InitDirectX.
            Try
                m_bDXZBuffer = Value
                If m_bDirectX And m_RenderType <> Type_RenderType.PixelShade Then
                    PictureBox1.Visible = False
                    InitDirectX()
                End If
                HitTest = m_bHitTest
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        End Set
    End Property

    Public Property RenderType() As Type_RenderType
        Get
            Return Me.m_RenderType
        End Get
        Set(ByVal Value As Type_RenderType)
            Me.m_RenderType = Value
            Me.Render()
        End Set
    End Property

    ''' <summary>
    ''' Same flag the constructor uses: while True, Render and the real-time loop draw nothing.
    ''' </summary>
    Public Property LockAutoRender() As Boolean
        Get
            Return Me.m_InitializingControls
        End Get
        Set(ByVal Value As Boolean)
            Me.m_InitializingControls = Value
        End Set
    End Property

    Public Property ZoomByWheel() As Boolean
        Get
            Return Me.m_ZoomByWheel
        End Get
        Set(ByVal Value As Boolean)
            Me.m_ZoomByWheel = Value
        End Set
    End Property

    Public ReadOnly Property DirectXCapable() As Boolean
        Get
            Return m_bDirectXCapable
        End Get
    End Property

    Public Property SetVisible_LabelCamera() As Boolean
        Get
            Return Me.lblCamera.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.lblCamera.Visible = Value
        End Set
    End Property

    Public Property SetVisible_ControlsPanel() As Boolean
        Get
            Return Me.pnlOptions.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.pnlOptions.Visible = Value
        End Set
    End Property

    Public Property SetVisible_RenderTypeControl() As Boolean
        Get
            Return Me.cmbRenderType.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.cmbRenderType.Visible = Value
        End Set
    End Property

    Public Property SetVisible_DXControls() As Boolean
        Get
            Return Me.chkDX.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.chkDX.Visible = Value
            Me.cmdCaps.Visible = Value
            Me.chkDXZ.Visible = Value
        End Set
    End Property

    Public Property SetVisible_ZBufferControl() As Boolean
        Get
            Return Me.chkZBuffer.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.chkZBuffer.Visible = Value
        End Set
    End Property

    Public Property SetVisible_ABufferControl() As Boolean
        Get
            Return Me.chkABuffer.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.chkABuffer.Visible = Value
        End Set
    End Property

    Public Property SetVisible_AAControl() As Boolean
        Get
            Return Me.chkAA.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.chkAA.Visible = Value
        End Set
    End Property

    Public Property SetVisible_CameraControls() As Boolean
        Get
            Return Me.cmbCameras.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.cmbCameras.Visible = Value
            Me.Label2.Visible = Value
        End Set
    End Property

    Public Property SetVisible_ZoomControl() As Boolean
        Get
            Return Me.tbZoom.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.tbZoom.Visible = Value
            Me.lblZoom.Visible = Value
        End Set
    End Property

    Public Property SetVisible_RealTimeControl() As Boolean
        Get
            Return Me.chkRealTime.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.chkRealTime.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' Skipped in real-time mode, since the idle loop already calls Rendering continuously. Errors
    ''' are reported in a message box, not thrown.
    ''' </summary>
    Public Sub Render()
        Try
            If m_RealTime = False Then
                Rendering()
            End If
        Catch ex As N3Dv1.N3DException.Exception
            MsgBox("N3DException=" & ex.Message & " " & ex.StackTrace)
        Catch ex As Exception
            MsgBox("Exception=" & ex.Message)
        End Try
    End Sub

    Private Sub Rendering()
        If m_InitializingControls = True Then Exit Sub
        ' Counted before the minimise and camera checks, so the FPS label counts calls that draw
        ' nothing too.
        m_FPS += 1
        ' Nothing is drawn while the parent form is minimised.
        If Not (ParentForm Is Nothing) Then
            If ParentForm.WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If
        End If
        Try
            If Not m_ViewPort.Camera Is Nothing Then
                ' In Direct3D mode the viewport still rasterises first, leaving the screen-space
                ' Gouraud triangles for RenderDirectX to upload. The Wireframe and FastShade
                ' choices and the Direct3D z-buffer setting are passed through as flags.
                If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
                    m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.NormalTracing, False, True, m_bDXZBuffer, m_SimpleMaterial, m_RenderType = Type_RenderType.FastShade, m_RenderType = Type_RenderType.Wireframe, m_RenderType = Type_RenderType.Wireframe)
                    RenderDirectX()
                Else
                    ' Software path: the viewport draws into its own image, which is then copied
                    ' to the picture box at 0,0.
                    m_ViewPort.AntiAliasing = m_AA
                    If m_RenderType = Type_RenderType.Wireframe Then
                        m_ViewPort.RenderWireframe(m_Scene, Color.White, False)
                    Else
                        ' GetBuffer is the inverse of the z-buffer box; when the box is checked,
                        ' Get_ZBuffer is called after the scanline pass instead.
                        m_ViewPort.GetBuffer = Not m_ZBuffer
                        m_ViewPort.ABufferAA = m_ABuffer
                        ' PixelShade uses the LightMapOnly tracing mode. FastShade and VertexShade
                        ' differ only in the flag that is True for FastShade.
                        Select Case m_RenderType
                            Case Type_RenderType.FastShade
                                m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.NormalTracing, False, False, False, m_SimpleMaterial, True, False, False)
                            Case Type_RenderType.VertexShade
                                m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.NormalTracing, False, False, False, m_SimpleMaterial, False, False, False)
                            Case Type_RenderType.PixelShade
                                m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.LightMapOnly, False, False, False, m_SimpleMaterial, False, False, False)
                        End Select
                        If m_ZBuffer Then m_ViewPort.Get_ZBuffer()
                    End If
                    Using g As Graphics = PictureBox1.CreateGraphics
                        g.DrawImage(m_ViewPort.Image, 0, 0)
                    End Using
                End If

            End If
            ' Raised after every call that gets past the minimise check, with or without a camera.
            RaiseEvent onRender()
        Catch ex As N3Dv1.N3DException.Exception
            MsgBox("N3DException=" & ex.Message & " " & ex.StackTrace)
        Catch ex As Exception
            MsgBox("Exception=" & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Invalidates whichever surface is showing, so its Paint handler redraws the last result
    ''' without a new rasterisation.
    ''' </summary>
    Public Sub RefreshPicture()
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Refresh()
        Else
            PictureBox1.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Probe: creates a hardware device on this control with the settings InitDirectX uses and
    ''' disposes it at once. Reaching the end sets DirectXCapable; any failure is swallowed and
    ''' leaves it False. Called from Load.
    ''' </summary>
    Public Sub SpeedUp_ByDirectX()
        Try
            InitPresentParams()
            If Not m_device Is Nothing Then
                DirectCast(m_device, Device).Reset(New PresentParameters() {DirectCast(m_presentParameters, PresentParameters)})
            End If
            InitPresentParams()
            Dim flags As CreateFlags = CreateFlags.SoftwareVertexProcessing
            flags = flags Or CreateFlags.FpuPreserve
            m_device = New Device(0, DeviceType.Hardware, Me, flags, _
               New PresentParameters() {DirectCast(m_presentParameters, PresentParameters)})
            DirectCast(m_device, Device).Dispose()
            m_device = Nothing
            m_bDirectXCapable = True
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Releases the vertex array, the vertex buffer and the device. Afterwards m_device is Nothing,
    ''' which cmdCaps checks.
    ''' </summary>
    Private Sub ClearDirectX()
        Try
            m_list = Nothing
            If Not (m_vb Is Nothing) Then
                m_vb.Dispose()
                m_vb = Nothing
            End If
            If Not (m_device Is Nothing) Then
                DirectCast(m_device, Device).Dispose()
                m_device = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub InitDirectX()
        Try
            ' Parameters are built once to reset an existing device, which is then released, and
            ' built fresh for the new device that is stored in m_device.
            InitPresentParams()
            If Not m_device Is Nothing Then
                DirectCast(m_device, Device).Reset(New PresentParameters() {DirectCast(m_presentParameters, PresentParameters)})
                DirectCast(m_device, Device).Dispose()
            End If
            InitPresentParams()
            ' Software vertex processing fits because the vertices are already transformed.
            ' FpuPreserve stops Direct3D from changing the process's floating-point precision.
            Dim flags As CreateFlags = CreateFlags.SoftwareVertexProcessing
            flags = flags Or CreateFlags.FpuPreserve
            m_device = New Device(0, DeviceType.Hardware, Me, flags, _
               New PresentParameters() {DirectCast(m_presentParameters, PresentParameters)})
            ' Resizing while the parent form is minimised is cancelled by OnDeviceResizing.
            AddHandler DirectCast(m_device, Device).DeviceResizing, AddressOf Me.OnDeviceResizing
            m_MaxPrimitives = DirectCast(m_device, Device).DeviceCaps.MaxPrimitiveCount
        Catch ex As Direct3D.DeviceLostException
            Throw New N3DException(New Exception("D3D.DeviceLostException"))
        Catch ex As Direct3D.InvalidCallException
            Throw New N3DException(New Exception("D3D.InvalidCallException"))
        Catch ex As Direct3D.InvalidDeviceException
            Throw New N3DException(New Exception("D3D.InvalidDeviceException"))
        Catch ex As Direct3D.NotAvailableException
            Throw New N3DException(New Exception("DirectX not available!"))
        Catch ex As Exception
            Throw New N3DException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels the device's automatic reset on resize while the parent form is minimised, when the
    ''' window has no usable size.
    ''' </summary>
    Private Sub OnDeviceResizing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If Not (ParentForm Is Nothing) Then
            If ParentForm.WindowState = FormWindowState.Minimized Then
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub InitPresentParams()
        Try
            m_presentParameters = New PresentParameters()
            With DirectCast(m_presentParameters, PresentParameters)
                .EnableAutoDepthStencil = False
                .BackBufferCount = 1
                .DeviceWindow = Me
                .PresentationInterval = PresentInterval.Default
                .SwapEffect = SwapEffect.Discard
                .Windowed = Not m_bDXFullScreen
                ' Zero width and height with an Unknown format let Direct3D take the window's
                ' client size and the current display format in windowed mode.
                .BackBufferHeight = 0
                .BackBufferWidth = 0
                .BackBufferFormat = Microsoft.DirectX.Direct3D.Format.Unknown
                ' Depth formats are tried from 32 bits down to 16 against an X8R8G8B8 display
                ' format on adapter 0. The first one the hardware accepts is used; if none passes,
                ' no format is set here.
                If m_bDXZBuffer Then
                    .EnableAutoDepthStencil = True
                    If Microsoft.DirectX.Direct3D.Manager.CheckDeviceFormat(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Usage.DepthStencil, Microsoft.DirectX.Direct3D.ResourceType.Surface, Microsoft.DirectX.Direct3D.DepthFormat.D32) Then
                        .AutoDepthStencilFormat = DepthFormat.D32
                    ElseIf Microsoft.DirectX.Direct3D.Manager.CheckDeviceFormat(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Usage.DepthStencil, Microsoft.DirectX.Direct3D.ResourceType.Surface, Microsoft.DirectX.Direct3D.DepthFormat.D24S8) Then
                        .AutoDepthStencilFormat = DepthFormat.D24S8
                    ElseIf Microsoft.DirectX.Direct3D.Manager.CheckDeviceFormat(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Usage.DepthStencil, Microsoft.DirectX.Direct3D.ResourceType.Surface, Microsoft.DirectX.Direct3D.DepthFormat.D24X8) Then
                        .AutoDepthStencilFormat = DepthFormat.D24X8
                    ElseIf Microsoft.DirectX.Direct3D.Manager.CheckDeviceFormat(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Microsoft.DirectX.Direct3D.Usage.DepthStencil, Microsoft.DirectX.Direct3D.ResourceType.Surface, Microsoft.DirectX.Direct3D.DepthFormat.D16) Then
                        .AutoDepthStencilFormat = DepthFormat.D16
                    End If

                End If
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' One TransformedColored vertex for each corner of the triangles that the scanline render left
    ''' in the viewport for an external engine, in their drawing order, copied into a vertex buffer.
    ''' </summary>
    Private Sub InitDataDirectX()
        Dim arTriangles() As N3Dv1.Gouraud2DTriangle = m_ViewPort.Gouraud2DTrianglesBuffer
        ' Three slots per triangle: for example, 4 triangles give indices 0 to 11.
        ReDim m_list(arTriangles.Length * 3 - 1)
        For i As Integer = 0 To arTriangles.Length - 1
            With arTriangles(i)
                ' Each corner keeps its screen X, Y and depth, rhw is fixed at 1 and the colour is
                ' the triangle's colour for that corner, so Direct3D only interpolates colour and
                ' depth.
                m_list(i * 3) = New CustomVertex.TransformedColored(.V1X, .V1Y, .Z1, 1.0F, .C1)
                m_list(i * 3 + 1) = New CustomVertex.TransformedColored(.V2X, .V2Y, .Z2, 1.0F, .C2)
                m_list(i * 3 + 2) = New CustomVertex.TransformedColored(.V3X, .V3Y, .Z3, 1.0F, .C3)
            End With
        Next
        ' A new write-only buffer sized to this frame is made on each call, and the previous one
        ' is released.
        If Not (m_vb Is Nothing) Then m_vb.Dispose()
        m_vb = New VertexBuffer(GetType(CustomVertex.TransformedColored), m_list.Length, DirectCast(m_device, Device), Usage.WriteOnly, CustomVertex.TransformedColored.Format, Pool.Default)
        m_vb.SetData(m_list, 0, LockFlags.None)
    End Sub

    ''' <summary>
    ''' Uploads the current triangles and presents them. Paint handlers pass True, which skips
    ''' device recovery and silences invalid-call and general errors. Other Direct3D errors are
    ''' rethrown as N3DException under their name.
    ''' </summary>
    Private Sub RenderDirectX(Optional ByVal bLockMSGError As Boolean = False)
        Dim defaultBackColor As Color = Color.White
        Try
            If m_ViewPort Is Nothing Then Exit Sub

            InitDataDirectX()

            With DirectCast(m_device, Device)
                ' With the z-buffer on, depth is cleared to 1.0 and a fragment passes only if it
                ' is nearer than what is stored.
                If m_bDXZBuffer Then
                    .Clear(ClearFlags.ZBuffer Or ClearFlags.Target, defaultBackColor, 1.0F, 0)
                    .RenderState.ZBufferEnable = True
                    .RenderState.ZBufferFunction = Compare.Less
                Else
                    .Clear(ClearFlags.Target, defaultBackColor, 1.0F, 0)
                    .RenderState.ZBufferEnable = False
                End If
            End With

            With DirectCast(m_device, Device)
                .BeginScene()
                .VertexFormat = CustomVertex.TransformedColored.Format
                ' Wireframe mode draws the same triangles as outlines through the fill mode.
                If m_RenderType = Type_RenderType.Wireframe Then
                    .RenderState.FillMode = FillMode.WireFrame
                Else
                    .RenderState.FillMode = FillMode.Solid
                End If
                .SetStreamSource(0, m_vb, 0)

                ' Fewer than three vertices make no whole triangle, so nothing is drawn, but the
                ' cleared frame is still presented.
                If m_list.Length >= 3 Then
                    ' Large lists are split into batches of m_MaxPrimitives \ 3 triangles, with
                    ' StartPrimitives counting vertices. Example: with a cap of 300 and 750
                    ' vertices, batches of 100 triangles start at vertices 0 and 300. The loop
                    ' stops at 600 because 200 + 100 is not below 250, and the remaining 150
                    ' vertices go as 50 triangles.
                    If m_list.Length \ 3 > m_MaxPrimitives \ 3 Then
                        Dim PrimitiveCount As Integer = m_MaxPrimitives \ 3
                        Dim StartPrimitives As Integer = 0
                        Do While (StartPrimitives \ 3) + PrimitiveCount < m_list.Length \ 3
                            .DrawPrimitives(PrimitiveType.TriangleList, StartPrimitives, PrimitiveCount)
                            StartPrimitives = StartPrimitives + PrimitiveCount * 3
                        Loop
                        If m_list.Length - StartPrimitives > 0 Then
                            .DrawPrimitives(PrimitiveType.TriangleList, StartPrimitives, (m_list.Length - StartPrimitives) \ 3)
                        End If
                    Else
                        .DrawPrimitives(PrimitiveType.TriangleList, 0, m_list.Length \ 3)
                    End If
                End If

                .EndScene()
                .Present()
            End With
        Catch ex As Direct3D.DeviceLostException
            If Not bLockMSGError Then
                Try
                    InitDirectX()
                Catch ex2 As Exception
                    Throw New N3DException(ex2)
                End Try
            End If
        Catch ex As Direct3D.ConflictingRenderStateException
            Throw New N3DException(New Exception("D3D.ConflictingRenderStateException"))
        Catch ex As Direct3D.DeviceNotResetException
            Throw New N3DException(New Exception("D3D.DeviceNotResetException"))
        Catch ex As Direct3D.DriverInternalErrorException
            Throw New N3DException(New Exception("D3D.DriverInternalErrorException"))
        Catch ex As Direct3D.DriverInvalidCallException
            Throw New N3DException(New Exception("D3D.DriverInvalidCallException"))
        Catch ex As Direct3D.InvalidCallException
            If Not bLockMSGError Then
                Throw New N3DException(New Exception("D3D.InvalidCallException"))
            End If
        Catch ex As Direct3D.InvalidDeviceException
            Throw New N3DException(New Exception("D3D.InvalidDeviceException"))
        Catch ex As Direct3D.MoreDataException
            Throw New N3DException(New Exception("D3D.MoreDataException"))
        Catch ex As Direct3D.NotAvailableException
            Throw New N3DException(New Exception("D3D.NotAvailableException"))
        Catch ex As Direct3D.NotFoundException
            Throw New N3DException(New Exception("D3D.NotFoundException"))
        Catch ex As Direct3D.OutOfVideoMemoryException
            Throw New N3DException(New Exception("D3D.OutOfVideoMemoryException"))
        Catch ex As Direct3D.TooManyOperationsException
            Throw New N3DException(New Exception("D3D.TooManyOperationsException"))
        Catch ex As Direct3D.WasStillDrawingException
            Throw New N3DException(New Exception("D3D.WasStillDrawingException"))
        Catch ex As Direct3D.GraphicsException
            Throw New N3DException(New Exception("D3D.GraphicsException"))
        Catch ex As Exception
            If Not bLockMSGError Then
                Throw New N3DException(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Key previewing on the parent form lets its KeyUp be re-raised as this control's KeyUp,
    ''' whichever child has focus.
    ''' </summary>
    Private Sub N3DViewer_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ParentChanged
        If Not Me.ParentForm Is Nothing Then
            Me.ParentForm.KeyPreview = True
            ' Load runs this again, so a handler already there is taken off first.
            RemoveHandler Me.ParentForm.KeyUp, AddressOf Me.FireKeyUp
            AddHandler Me.ParentForm.KeyUp, AddressOf Me.FireKeyUp
        End If
    End Sub

    Private Sub FireKeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Me.OnKeyUp(e)
    End Sub

    ''' <summary>
    ''' Arrow keys are handed to OnKeyDown and reported as handled, so they do not move focus
    ''' between the child controls. Other keys go on to the base, so the form's shortcuts work.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim isInputKey As Boolean = False
        Select Case keyData
            Case Keys.Up
                Me.OnKeyDown(New System.Windows.Forms.KeyEventArgs(keyData))
                isInputKey = True
            Case Keys.Down
                Me.OnKeyDown(New System.Windows.Forms.KeyEventArgs(keyData))
                isInputKey = True
            Case Keys.Left
                Me.OnKeyDown(New System.Windows.Forms.KeyEventArgs(keyData))
                isInputKey = True
            Case Keys.Right
                Me.OnKeyDown(New System.Windows.Forms.KeyEventArgs(keyData))
                isInputKey = True
        End Select
        Return isInputKey OrElse MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Ends any drag still marked active, then focuses the picture box, which makes Selected True
    ''' and routes wheel events to it.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        PictureBox1_MouseUp(sender, e)
        Me.PictureBox1.Focus()
    End Sub

    ''' <summary>
    ''' Load probes Direct3D support and wires the parent form's KeyUp.
    ''' </summary>
    Private Sub N3DViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.SpeedUp_ByDirectX()
        N3DViewer_ParentChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Clicks on the control's own surface end a drag the same way and move focus to the zoom track
    ''' bar.
    ''' </summary>
    Private Sub N3DViewer_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        PictureBox1_MouseUp(sender, e)
        Me.tbZoom.Focus()
    End Sub

    ''' <summary>
    ''' While an instance picked by a press is dragged, each move with a button held is passed on
    ''' as InstanceSelectedMove; the mouse up ends the drag.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' A move to the same location as the last one is not passed on.
        If m_bAction AndAlso e.Button <> MouseButtons.None AndAlso e.Location <> m_OldMousePos Then
            RaiseEvent InstanceSelectedMove(Me, e)
        End If
        ' Stored on every move so the next comparison uses the latest position.
        m_OldMousePos = e.Location
    End Sub

    ''' <summary>
    ''' Moves over the control itself, which receives the mouse while Direct3D hides the picture
    ''' box, share the same drag logic.
    ''' </summary>
    Private Sub N3DViewer_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        PictureBox1_MouseMove(sender, e)
    End Sub

    Private Sub PictureBox1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        If m_bAction Then
            m_bAction = False
            RaiseEvent InstanceSelectedStop(Me)
        End If
    End Sub

    Private Sub N3DViewer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        PictureBox1_MouseUp(sender, e)
    End Sub

    Private Sub PictureBox1_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox1.MouseWheel
        If m_ZoomByWheel = False Then Exit Sub
        If m_ViewPort.Camera Is Nothing Then Exit Sub

        Dim lngProposedValue As Integer
        Dim intLastDelta As Integer = e.Delta

        ' Each 120 units of wheel delta change the zoom by 3: a zoom of 45 with a delta of -240
        ' gives 45 - 2 * 3 = 39. The Single result is rounded when stored in the Integer, then
        ' clamped to 1..179 through the track bar, which sets the camera's zoom.
        If intLastDelta < 0 Then
            'Out
            lngProposedValue = CSng(m_ViewPort.Camera.Zoom - (Math.Abs(intLastDelta) / 120.0F) * 3.0F)
        Else
            'In
            lngProposedValue = CSng(m_ViewPort.Camera.Zoom + (intLastDelta / 120.0F) * 3.0F)
        End If

        If lngProposedValue <= 0 Then
            Me.tbZoom.Value = 1
        ElseIf lngProposedValue > 179 Then
            Me.tbZoom.Value = 179
        Else
            Me.tbZoom.Value = lngProposedValue
        End If

        m_ViewPort.Camera.Zoom = CSng(tbZoom.Value)

        ' The control does not re-render here; SceneChanged tells the host the view changed.
        RaiseEvent SceneChanged()

    End Sub

    Private Sub N3DViewer_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        PictureBox1_MouseWheel(sender, e)
    End Sub

    ''' <summary>
    ''' Repaints without rasterising again. In Direct3D mode it re-uploads and presents the last
    ''' triangles with errors muted; otherwise it copies the viewport's last image.
    ''' </summary>
    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        If Not (ParentForm Is Nothing) Then
            If ParentForm.WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If
        End If
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Me.RenderDirectX(True)
        Else
            If Not m_ViewPort.Image Is Nothing Then
                e.Graphics.DrawImage(m_ViewPort.Image, 0, 0)
            End If
        End If

    End Sub

    Private Sub N3DViewer_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If Not (ParentForm Is Nothing) Then
            If ParentForm.WindowState = FormWindowState.Minimized Then
                Exit Sub
            End If
        End If
        ' The control's own Paint only draws in Direct3D mode, when the picture box is hidden.
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Me.RenderDirectX(True)
        End If
    End Sub

    Private Sub N3DViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Dim BorderSize As Integer = 0
        ' A border takes 2 pixels off the panel and picture box sizes.
        If Me.BorderStyle <> Windows.Forms.BorderStyle.None Then BorderSize = 2

        pnlOptions.Top = 5 - pnlOptions.Height
        pnlOptions.Width = Me.Width - BorderSize

        Me.PictureBox1.Location = New Point(0, 0)
        Me.PictureBox1.Size = New Size(Me.Width - BorderSize, Me.Height - BorderSize)

        ' The viewport is rebound to the resized picture box. As with zoom changes, the host
        ' learns of it through SceneChanged.
        m_ViewPort.SetScreen(Me.PictureBox1.CreateGraphics, 0, 0, False)

        RaiseEvent SceneChanged()

    End Sub

    ''' <summary>
    ''' Left empty, so the background is never erased over the rendered image or the Direct3D
    ''' output.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)
    End Sub

    Private Sub tbZoom_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbZoom.Scroll
        ' Dragging the zoom bar sets the camera's zoom directly; without a camera it has no
        ' effect.
        If Not m_ViewPort.Camera Is Nothing Then
            m_ViewPort.Camera.Zoom = CSng(tbZoom.Value)
            RaiseEvent SceneChanged()
        End If
    End Sub

    Private Sub cmbRenderType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbRenderType.SelectedIndexChanged
        m_RenderType = cmbRenderType.SelectedIndex
        ' Reassigning DirectX brings Direct3D up or down, since PixelShade always uses the
        ' software path; the new mode is then drawn.
        Me.DirectX = m_bDirectX
        Me.Render()
    End Sub

    Private Sub chkAA_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAA.CheckedChanged
        m_AA = chkAA.Checked
        Me.Render()
    End Sub

    Private Sub chkZBuffer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkZBuffer.CheckedChanged
        m_ZBuffer = chkZBuffer.Checked
        Me.Render()
    End Sub

    Private Sub chkABuffer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkABuffer.CheckedChanged
        m_ABuffer = chkABuffer.Checked
        ' The viewport screen is rebound with the A-buffer flag before rendering.
        m_ViewPort.SetScreen(Me.PictureBox1.CreateGraphics, 0, 0, m_ABuffer)
        Me.Render()
    End Sub

    Private Sub chkSimpleMaterial_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSimpleMaterial.CheckedChanged
        m_SimpleMaterial = chkSimpleMaterial.Checked
        Me.Render()
    End Sub

    Private Sub chkDX_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDX.CheckedChanged
        Me.DirectX = chkDX.Checked
        Me.Render()
    End Sub

    Private Sub chkDXZ_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDXZ.CheckedChanged
        Me.DXZBuffer = chkDXZ.Checked
        Me.Render()
    End Sub

    Private Sub cmdCaps_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCaps.Click
        ' Shows a few device capabilities, but only while Direct3D is drawing.
        If Not (m_device Is Nothing) And (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Dim strInfo As String = ""
            strInfo += "MaxPrimitiveCount=" & DirectCast(m_device, Device).DeviceCaps.MaxPrimitiveCount.ToString & vbCrLf
            strInfo += "MaxStreams=" & DirectCast(m_device, Device).DeviceCaps.MaxStreams.ToString & vbCrLf
            strInfo += "SupportsMultisampleToggle=" & DirectCast(m_device, Device).DeviceCaps.RasterCaps.SupportsMultisampleToggle.ToString & vbCrLf
            MsgBox(strInfo)
        Else
            MsgBox("DirectX not running")
        End If
    End Sub

    Private Sub m_ViewPort_InstanceMouseClick(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceMouseClick
        RaiseEvent InstanceMouseClick(objInstance, e)
    End Sub

    Private Sub m_ViewPort_InstanceMouseDoubleClick(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceMouseDoubleClick
        RaiseEvent InstanceMouseDoubleClick(objInstance, e)
    End Sub

    Private Sub m_ViewPort_InstanceMouseEnter(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceMouseEnter
        ' The hand cursor goes on whichever surface gets mouse events, matching the choice in
        ' HitTest.
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Me.Cursor = Cursors.Hand
        Else
            PictureBox1.Cursor = Cursors.Hand
        End If
        RaiseEvent InstanceMouseEnter(objInstance, e)
    End Sub

    Private Sub m_ViewPort_InstanceMouseLeave(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceMouseLeave
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Me.Cursor = Cursors.Default
        Else
            PictureBox1.Cursor = Cursors.Default
        End If
        RaiseEvent InstanceMouseLeave(objInstance, e)
    End Sub

    Private Sub m_ViewPort_InstanceMouseMove(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceMouseMove
        If (m_bDirectX And m_RenderType <> Type_RenderType.PixelShade) Then
            Me.Cursor = Cursors.Hand
        Else
            PictureBox1.Cursor = Cursors.Hand
        End If
        RaiseEvent InstanceMouseMove(objInstance, e)
    End Sub

    Private Sub m_ViewPort_InstanceSelected(ByVal Instance As N3Dv1.N3DInstance.BaseInstance, ByVal e As MouseEventArgs) Handles m_ViewPort.InstanceSelected
        ' The drag is marked as started after the host has handled the selection. Mouse moves with
        ' a button down then raise InstanceSelectedMove until the next mouse up.
        RaiseEvent InstanceSelected(Me, Instance, e)
        m_bAction = True
    End Sub

    Private Sub m_ViewPort_InstanceUnSelected(ByVal Instance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_ViewPort.InstanceUnSelected
        RaiseEvent InstanceUnSelected()
    End Sub


    Private Sub m_Scene_onSelection(ByVal Item As N3Dv1.N3DInstance.BaseInstance) Handles m_Scene.onSelection
        RaiseEvent onSelection()
    End Sub

    Private Sub m_ViewPort_RefreshViewport() Handles m_ViewPort.RefreshViewport
        RaiseEvent SceneChanged()
    End Sub

    Private Sub LoadCameras()

        ' Both maps are recreated before the scene check, so with no scene the combo and both maps
        ' stay empty.
        Me.cmbCameras.Items.Clear()

        Me.m_colCamerasComboIndex = New Collection()
        Me.m_colCamerasComboHash = New Collection()

        If Me.m_Scene Is Nothing Then
            Exit Sub
        End If

        Dim intIndex As Integer
        For Each objCamera As N3Dv1.N3DInstance.BaseCamera In Me.m_Scene.Cameras
            ' Keyed by hash code text: a camera whose hash is 1234 at combo index 2 is stored as
            ' "1234" to 2 in the index map, and "2" to "1234" in the hash map. Collection.Add
            ' throws on a duplicate key.
            intIndex = cmbCameras.Items.Add(objCamera.Key)

            Me.m_colCamerasComboIndex.Add(intIndex, CStr(objCamera.GetHashCode))
            Me.m_colCamerasComboHash.Add(CStr(objCamera.GetHashCode), CStr(intIndex))

        Next objCamera

        ' The current camera's entry is selected. Both callers set m_InitializingCamera first, so
        ' this does not switch cameras.
        If Not Me.m_ViewPort.Camera Is Nothing Then
            Me.cmbCameras.SelectedIndex = CInt(Me.m_colCamerasComboIndex(CStr(Me.m_ViewPort.Camera.GetHashCode)))
            Me.lblCamera.Text = Me.m_ViewPort.Camera.Key
        Else
            Me.lblCamera.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' A camera added to the scene refreshes the combo without changing the active camera; other
    ''' elements are ignored.
    ''' </summary>
    Private Sub DelegateAddNewItem(ByVal source As N3Dv1.N3DElement.BaseElement)

        If TypeOf (source) Is N3Dv1.N3DInstance.BaseCamera Then
            Me.m_InitializingCamera = True
            Call LoadCameras()
            Me.m_InitializingCamera = False
        End If

    End Sub

    ''' <summary>
    ''' A user's choice maps the combo index back to the hash code, fetches that camera from the
    ''' scene by HashCodeType, sets it and renders.
    ''' </summary>
    Private Sub cmbCameras_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCameras.SelectedIndexChanged
        If Me.m_InitializingCamera Then
            Exit Sub
        End If

        If Not Me.m_Scene Is Nothing Then
            Me.Camera = Me.m_Scene.Cameras(New N3Dv1.N3DElement.HashCodeType(CInt(Me.m_colCamerasComboHash(CStr(cmbCameras.SelectedIndex)))))
            Me.Render()
        End If
    End Sub

    ''' <summary>
    ''' Hovering over the panel or any of its children cancels a pending hide and brings the panel
    ''' fully into view.
    ''' </summary>
    Private Sub AllMouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptions.MouseHover
        Me.Timer1.Enabled = False

        If pnlOptions.Top <> 0 Then
            pnlOptions.Top = 0
        End If
    End Sub

    Private Sub AllMouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlOptions.MouseLeave
        ' Leaving starts Timer1, whose first tick hides the panel unless a new hover stops the
        ' timer first.
        Me.Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If pnlOptions.Top = 0 Then
            pnlOptions.Top = 5 - pnlOptions.Height
        End If
        ' The timer disables itself, so each leave hides the panel at most once.
        Me.Timer1.Enabled = False
    End Sub

    ''' <summary>
    ''' Setting only changes the check box. chkRealTime_CheckedChanged does the work, including
    ''' refusing when another viewer owns real-time mode.
    ''' </summary>
    Public Property RealTime() As Boolean
        Get
            Return m_RealTime
        End Get
        Set(ByVal Value As Boolean)
            chkRealTime.Checked = Value
        End Set
    End Property

    ''' <summary>
    ''' Raised before each real-time frame with the time SetDrawingRoutine recorded. A handler sets
    ''' bCancel to True to stop the loop until the next idle event.
    ''' </summary>
    Public Event onDrawing(ByVal StartTime As Date, ByRef bCancel As Boolean)

    ''' <summary>
    ''' Disposal stops the idle loop at its next check.
    ''' </summary>
    Private Sub onClose(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Disposed
        m_bExit = True
    End Sub

    Private Sub chkRealTime_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRealTime.CheckedChanged
        Try
            ' g_N3DViewerHandleForRunTime holds the hash code of the one viewer in real-time mode,
            ' or -1 when there is none. When another viewer holds it, checking is undone and the
            ' refusal is shown as a message. Unchecking re-enters this handler, which runs the
            ' rest with Checked False and removes the idle handler.
            If g_N3DViewerHandleForRunTime <> Me.GetHashCode And g_N3DViewerHandleForRunTime <> -1 Then
                If chkRealTime.Checked Then
                    chkRealTime.Checked = False
                    Throw New N3DRunTimeJustUsedException
                End If
            Else
                If chkRealTime.Checked Then
                    g_N3DViewerHandleForRunTime = Me.GetHashCode
                Else
                    g_N3DViewerHandleForRunTime = -1
                End If
            End If
            m_RealTime = chkRealTime.Checked
            lblFPS.Visible = m_RealTime
            TimerFPS.Enabled = m_RealTime
            ' The idle handler is added or removed with the mode, and Render stops drawing on its
            ' own while the mode is on.
            If m_RealTime Then
                AddHandler Application.Idle, AddressOf OnApplicationIdle
            Else
                RemoveHandler Application.Idle, AddressOf OnApplicationIdle
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub


    Private Sub TimerFPS_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerFPS.Tick
        ' Shows the number of Rendering calls since the last tick, then restarts the count.
        Me.lblFPS.Text = m_FPS & " FPS"
        m_FPS = 0
        Application.DoEvents()
    End Sub

    Private m_dtStartTime As Date
    ''' <summary>
    ''' Renders frames back to back while the message queue is empty, real-time is on, the control
    ''' is not disposed and no onDrawing handler has cancelled. Once a message arrives the loop
    ''' returns, and the next Idle event resumes it. The 5 ms sleep between frames limits CPU use.
    ''' </summary>
    Protected Sub OnApplicationIdle(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim bcancel As Boolean = False

        Do While AppIsIdle() And m_RealTime = True And m_bExit = False And bcancel = False

            RaiseEvent onDrawing(m_dtStartTime, bcancel)

            Call Rendering()

            System.Threading.Thread.Sleep(5) 'NUOVO

        Loop

    End Sub


    ''' <summary>
    ''' Records the start time passed to every onDrawing call and attaches the routine; each call
    ''' resets that time.
    ''' </summary>
    Public Sub SetDrawingRoutine(ByVal v_delegate As onDrawingEventHandler)
        m_dtStartTime = Now()
        AddHandler onDrawing, v_delegate
    End Sub

    Public Sub ClearDrawingRoutine(ByVal v_delegate As onDrawingEventHandler)
        RemoveHandler onDrawing, v_delegate
    End Sub

    ''' <summary>
    ''' PeekMessage with no window and flags 0 looks at any message for this thread without removing
    ''' it. A zero return means the queue is empty.
    ''' </summary>
    Protected Function AppIsIdle() As Boolean
        Dim msgStruct As MessageStruct

        AppIsIdle = (PeekMessage(msgStruct, IntPtr.Zero, 0, 0, 0) = 0)
    End Function


End Class
