' Shows a three-by-three grid of randomly coloured cube shapes in an N3Dv1 scene and lets the user
' spin them by clicking on them. Pictures are drawn either from the viewport's own image or
' through Direct3D. Load builds the light, viewport and nine objects, then hooks Application.Idle
' so OnApplicationIdle can advance every object whose Animation flag is set and call Render while
' no window message is waiting. Mouse handlers recolour an object on hover; on press they either
' start a timed rotation for the idle loop or run a blocking rotation at once. In Direct3D mode
' the scanline pass fills the viewport triangle buffer that InitDataDirectX copies into a vertex
' buffer each frame.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1
    ''' <summary>
    ''' A flags value of 0 leaves any message in the queue, so AppIsIdle can test for pending input
    ''' without consuming it.
    ''' </summary>
    <System.Security.SuppressUnmanagedCodeSecurity()> _
    Public Declare Function PeekMessage Lib "User32.dll" Alias "PeekMessageA" (ByRef msg As MessageStruct, ByVal hWnd As IntPtr, ByVal messageFilterMin As Integer, ByVal messageFilterMax As Integer, ByVal flags As Integer) As Integer

    'watch for message events
    Structure MessageStruct
        ''' <summary>
        ''' The layout is passed ByRef to PeekMessage, which writes the peeked message into it;
        ''' AppIsIdle looks only at the return value.
        ''' </summary>
        Dim HWnd As IntPtr
        Dim Msg As System.Windows.Forms.Message
        Dim WParam As IntPtr
        Dim LParam As IntPtr
        Dim Time As Integer
        Dim P As System.Drawing.Point
    End Structure

    Public Const DisplayList As Integer = 1

    Dim WithEvents m_Scene As N3Dv1.Scene
    Dim m_ViewPort As N3Dv1.ViewPort
    ''' <summary>
    ''' These nine WithEvents fields let the Handles clauses below subscribe to each object's mouse
    ''' events. Assigning a new object to one of them, as ComboBox1 does for m_objCubo1, moves that
    ''' subscription to the new object.
    ''' </summary>
    Dim WithEvents m_objCubo1 As N3DInterface
    Dim WithEvents m_objCubo2 As N3DInterface
    Dim WithEvents m_objCubo3 As N3DInterface
    Dim WithEvents m_objCubo4 As N3DInterface
    Dim WithEvents m_objCubo5 As N3DInterface
    Dim WithEvents m_objCubo6 As N3DInterface
    Dim WithEvents m_objCubo7 As N3DInterface
    Dim WithEvents m_objCubo8 As N3DInterface
    Dim WithEvents m_objCubo9 As N3DInterface

    ''' <summary>
    ''' True only while the constructor runs, so CheckBox4_CheckedChanged ignores changes raised by
    ''' InitializeComponent before m_Scene exists.
    ''' </summary>
    Dim m_bInitializeComponent As Boolean
    Dim m_bExit As Boolean
    ''' <summary>
    ''' Counts calls to Render; TimerFPS_Tick shows the count and resets it.
    ''' </summary>
    Dim m_FPS As Integer
    Dim m_AnimationType As AnimationType
    ''' <summary>
    ''' Selects the Direct3D path in Render and Form_Paint; CheckBox2_Click sets and clears it.
    ''' </summary>
    Dim m_bDirectX As Boolean
    Dim m_bWireFrame As Boolean

    'directX
    Dim m_device As Object
    ''' <summary>
    ''' Both fields are typed Object, so the calls and With blocks on them are late-bound and
    ''' resolved at run time.
    ''' </summary>
    Dim m_presentParameters As Object
    Dim m_oldColor As Color
    ''' <summary>
    ''' Holds three vertices per triangle and is rebuilt every frame, so Length \ 3 is the triangle
    ''' count passed to DrawPrimitives.
    ''' </summary>
    Dim m_list() As CustomVertex.TransformedColored
    Dim m_vb As Microsoft.DirectX.Direct3D.VertexBuffer
    ''' <summary>
    ''' When true, the hover handlers return without touching the cursor or colours.
    ''' </summary>
    Dim m_bAnimation As Boolean
    Dim m_AnimationEnd As Boolean
    ''' <summary>
    ''' Chooses how MouseDown animates: true hands the rotation to the idle loop, false runs the
    ''' blocking Animation routine. Load and Button1 set it.
    ''' </summary>
    Dim m_Loop As Boolean

#Region "events"
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objCubo As N3DInterface
        Dim objCubeMesh As N3Dv1.Primitive
        Dim i As Integer

        Try
            ' Turns off the WinForms check that controls are used only from the thread that
            ' created them, for every control in the process.
            Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            m_bDirectX = False
            m_bWireFrame = False
            m_Loop = False

            ' Starts the timer that publishes and resets m_FPS.
            TimerFPS.Enabled = True

            m_Scene = New N3Dv1.Scene

            'light
            m_Scene.Lights.Add(New N3Dv1.N3DInstance.Light, "Luce")
            ' The light sits on the Z axis at -5000, between the origin and the cubes placed at Z
            ' -30000.
            m_Scene.Lights("Luce").Position = New N3Dv1.Point3D(0, 0, -5000.0F)
            CType(m_Scene.Lights("Luce"), N3Dv1.N3DInstance.Light).Value = 0.5F
            ' The light is excluded from drawing, picking and mouse events, so only the nine
            ' objects react to the mouse.
            m_Scene.Lights("Luce").CanRender = False
            m_Scene.Lights("Luce").CanSelect = False
            m_Scene.Lights("Luce").CanFireEventsMouse = False


            'Controlla gli eventi del mouse 
            'e attiva il motore di disegno 
            'della scena in base 
            'allo stato del mouse sull'oggetto
            m_ViewPort = New N3Dv1.ViewPort(m_Scene.Cameras(1))
            m_ViewPort.EventControl = Me

            'viewport
            m_ViewPort.SetScreen(Me.CreateGraphics, Me.ClientSize.Width, Me.ClientSize.Height, False)

            ' Seeds Rnd from the system timer, so the colours differ between runs.
            Randomize()

            ' A single Primitive instance supplies the shape for all nine objects.
            objCubeMesh = New N3Dv1.Primitive

            For i = 1 To 9
                objCubo = New N3DInterface

                objCubo.Shape = objCubeMesh.CubeMesh()

                ' The keys "Cubo1" to "Cubo9" are used for every later lookup; ComboBox1 replaces
                ' the object stored under "Cubo1".
                m_Scene.Objects.Add(objCubo, "Cubo" & i)

                ' i Mod 3 gives columns 1,2,0. For example, i=1 gets X 0, i=2 gets X -6000 and i=3
                ' gets X 6000.
                ' Rows hold three cubes each. i=1..3 get Y 6000, i=4..6 get Y 0 and i=7..9 get Y
                ' -6000.
                m_Scene.Objects("Cubo" & i).Position = New N3Dv1.Point3D(-6000 * (i Mod 3) + 6000, -6000.0 * Fix((i - 1) / 3) + 6000.0, -30000)

                ' Each channel is 255 * Rnd(), a value in 0 to 255 once converted to Integer, so
                ' every object gets its own random opaque colour.
                m_Scene.Objects("Cubo" & i).Color = New N3Dv1.N3DColor.ColorF(Color.FromArgb(255 * Rnd(), 255 * Rnd(), 255 * Rnd()))
                ' Stores the starting colour so MouseLeave can restore it after the hover colour.
                objCubo.OldColor = m_Scene.Objects("Cubo" & i).Color.ToColor(True)
            Next i

            ' Assigning the WithEvents fields after the objects are added is what connects their
            ' mouse events to the handlers.
            m_objCubo1 = m_Scene.Objects("Cubo1")
            m_objCubo2 = m_Scene.Objects("Cubo2")
            m_objCubo3 = m_Scene.Objects("Cubo3")
            m_objCubo4 = m_Scene.Objects("Cubo4")
            m_objCubo5 = m_Scene.Objects("Cubo5")
            m_objCubo6 = m_Scene.Objects("Cubo6")
            m_objCubo7 = m_Scene.Objects("Cubo7")
            m_objCubo8 = m_Scene.Objects("Cubo8")
            m_objCubo9 = m_Scene.Objects("Cubo9")


            ' Draws the first frame before the idle loop takes over.
            Render()

            m_Loop = True

            ' Idle fires whenever the message queue empties; OnApplicationIdle then keeps
            ' animating and rendering until a message arrives.
            AddHandler Application.Idle, AddressOf OnApplicationIdle

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Overriding without calling MyBase drops the base behaviour, including raising
    ''' BackColorChanged.
    ''' </summary>
    Protected Overrides Sub OnBackColorChanged(ByVal e As System.EventArgs)

    End Sub

    Private Sub Form1_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        ' End stops the process immediately after the flag is set.
        m_bExit = True
        End
    End Sub

    ''' <summary>
    ''' Paint can fire before Load has built the scene, hence the nested checks. In Direct3D mode it
    ''' redraws through the device; otherwise it copies the last viewport image to the form.
    ''' </summary>
    Private Sub Form_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint


        If Not m_Scene Is Nothing Then
            If Not m_Scene.Cameras(1) Is Nothing Then
                If Not m_ViewPort Is Nothing Then
                    If m_bDirectX = True Then

                        RenderDirectX()
                        Application.DoEvents()

                    Else

                        If Not m_ViewPort.Image Is Nothing Then
                            e.Graphics.DrawImage(m_ViewPort.Image, 0, 0)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' After a resize the viewport is given the new client size and the scene is redrawn at that
    ''' size.
    ''' </summary>
    Private Sub Form_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize

        Try
            If Not m_Scene Is Nothing Then
                If Not m_Scene.Cameras(1) Is Nothing Then
                    If Not m_ViewPort Is Nothing Then
                        m_ViewPort.SetScreen(Me.CreateGraphics, Me.ClientSize.Width, Me.ClientSize.Height, False)

                        Render()
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Handles the press for all nine objects. With m_Loop true it only records a random unit axis,
    ''' the current orientation and the start time, and sets Animation so OnApplicationIdle performs
    ''' the rotation.
    ''' </summary>
    Private Sub m_objCubo1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_objCubo9.MouseDown, m_objCubo8.MouseDown, m_objCubo7.MouseDown, m_objCubo6.MouseDown, m_objCubo5.MouseDown, m_objCubo4.MouseDown, m_objCubo3.MouseDown, m_objCubo2.MouseDown, m_objCubo1.MouseDown

        Try
            If m_Loop = True Then
                Dim objCubo As N3DInterface

                Randomize()

                objCubo = CType(sender, N3DInterface)


                ' Each component is Rnd() * 2 - 1, in the range -1 to 1; Normalize then turns the
                ' vector into a unit axis.
                objCubo.Direction.set_Values(Rnd() * 2.0F - 1.0F, Rnd() * 2.0F - 1.0F, Rnd() * 2.0F - 1.0F)
                objCubo.Direction.Normalize()
                ' The rotation is composed onto this orientation, so repeated clicks add to the
                ' previous result instead of starting from rest.
                objCubo.StartQuaternion = CType(sender, N3Dv1.N3DInstance.BaseInstance).QuaternionTransform
                objCubo.StartAnimDate = Date.Now
                objCubo.Animation = True

            Else

                Animation(sender)

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub m_objCubo1_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_objCubo9.MouseEnter, m_objCubo8.MouseEnter, m_objCubo7.MouseEnter, m_objCubo6.MouseEnter, m_objCubo5.MouseEnter, m_objCubo4.MouseEnter, m_objCubo3.MouseEnter, m_objCubo2.MouseEnter, m_objCubo1.MouseEnter
        Try
            If m_bAnimation Then Exit Sub

            Me.Cursor = Cursors.Hand

            ' sender is typed Object, so color, ToColor and OldColor are late-bound. This value is
            ' saved in m_oldColor, but MouseLeave restores from OldColor.
            m_oldColor = sender.color.ToColor(True)
            sender.color = New N3Dv1.N3DColor.ColorF(Color.DarkGoldenrod)

            Render()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub m_objCubo1_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_objCubo9.MouseLeave, m_objCubo8.MouseLeave, m_objCubo7.MouseLeave, m_objCubo6.MouseLeave, m_objCubo5.MouseLeave, m_objCubo4.MouseLeave, m_objCubo3.MouseLeave, m_objCubo2.MouseLeave, m_objCubo1.MouseLeave
        Try

            If m_bAnimation Then Exit Sub

            Me.Cursor = Cursors.Default

            ' Restores the colour recorded at Load, not the value saved in m_oldColor.
            sender.color = New N3Dv1.N3DColor.ColorF(CType(sender.OldColor, Color))

            Render()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only m_objCubo1 is subscribed here; DoEvents lets queued messages run while the pointer
    ''' moves over that object.
    ''' </summary>
    Private Sub m_objCubo1_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_objCubo1.MouseMove
        Application.DoEvents()
    End Sub

#End Region

    ''' <summary>
    ''' Rotates one object about a random unit axis for about 1.1 s, blocking the caller while it
    ''' loops. dbT is elapsed ms / 1100 and Theta is dbT * π, so at 550 ms dbT = 0.5 and Theta =
    ''' π/2. The loop exits on the first pass after 1100 ms, which leaves Theta just above π.
    ''' </summary>
    Private Sub Animation(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance)
        Dim objDirection As N3Dv1.Point3D
        Dim ElapsedTime As TimeSpan
        Dim objQuaternionFisso As N3Dv1.Quaternion
        Dim objQuaternion As N3Dv1.Quaternion

        Dim Theta As Single
        Dim dbT As Single
        Dim StartDate As Date


        objDirection = New N3Dv1.Point3D

        objDirection.set_Values(Rnd() * 2.0F - 1.0F, Rnd() * 2.0F - 1.0F, Rnd() * 2.0F - 1.0F)
        objDirection.Normalize()

        objQuaternionFisso = objInstance.QuaternionTransform

        StartDate = Date.Now

        dbT = 0
        Do
            ElapsedTime = Date.Now - StartDate

            ' Seconds plus Milliseconds rebuilds the elapsed time in ms; that is exact here
            ' because the run ends well under one minute.
            dbT = (ElapsedTime.Seconds * 1000 + ElapsedTime.Milliseconds) / 1100

            Theta = dbT * Math.PI

            objQuaternion = N3Dv1.Quaternion.BuildByAxis(Theta, objDirection.X, objDirection.Y, objDirection.Z)
            ' Each frame applies the whole angle to the saved start orientation, not to the
            ' previous frame, so the result depends only on elapsed time.
            objInstance.QuaternionTransform = N3Dv1.Quaternion.Multiply(objQuaternionFisso, objQuaternion)
            Render()

        Loop Until ElapsedTime.Seconds * 1000 + ElapsedTime.Milliseconds > 1100

    End Sub

    ''' <summary>
    ''' Redraws the scene and counts the call for the FPS label. The scanline pass runs in both
    ''' modes because InitDataDirectX reads the triangle buffer it fills. When CheckBox3 is checked
    ''' the frame is computed but not shown.
    ''' </summary>
    Private Sub Render()
        m_FPS = m_FPS + 1

        If m_bDirectX Then

            m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.Default_, False, True, False, False, False, False, False)

            If Not CheckBox3.Checked Then
                RenderDirectX()
            End If

        Else

            If m_bWireFrame Then
                m_ViewPort.RenderWireframe(m_Scene, Color.White, False)
            Else
                m_ViewPort.RenderScanLine(m_Scene, N3Dv1.ViewPort.RenderScanLineType.Default_, False, False, False, False, False, False, False)
            End If
            If Not CheckBox3.Checked Then
                Me.CreateGraphics.DrawImage(m_ViewPort.Image, 0, 0)
            End If

        End If
        ' Pumps pending messages so input is still handled during the Animation loop and the idle
        ' loop, both of which call Render repeatedly.
        Application.DoEvents()

    End Sub

#Region "DirectX"

    ''' <summary>
    ''' Releases the vertex buffer first, because it was created on the device, and then the device;
    ''' both fields are left Nothing for the next InitDirectX.
    ''' </summary>
    Public Sub ClearDirectX()

        Try
            m_list = Nothing

            'add this for vertexbuffer
            If Not m_vb Is Nothing Then
                m_vb.Dispose()
                m_vb = Nothing
            End If

            If Not m_device Is Nothing Then
                CType(m_device, Microsoft.DirectX.Direct3D.Device).Dispose()
                m_device = Nothing
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string on success and a message on failure; CheckBox2_Click treats any
    ''' non-empty result as failure.
    ''' </summary>
    Public Function InitDirectX() As String
        Dim ex1 As Microsoft.DirectX.Direct3D.NotAvailableException
        Dim ex2 As Exception

        Try

            InitPresentParams()

            If Not (m_device Is Nothing) Then
                ' Try to put the device into a lost state
                m_device.Reset(m_presentParameters)
            End If

            InitPresentParams()
            ' Uses adapter 0 with a hardware device, software vertex processing and the form as
            ' the focus window.
            m_device = New Microsoft.DirectX.Direct3D.Device( _
                        0, _
                        Microsoft.DirectX.Direct3D.DeviceType.Hardware, _
                        Me, _
                        Microsoft.DirectX.Direct3D.CreateFlags.SoftwareVertexProcessing, _
                        m_presentParameters)

            Return ""
        Catch ex As Microsoft.DirectX.Direct3D.NotAvailableException
            ex1 = ex
            Return "DirectX not available!"
        Catch ex As Exception
            ex2 = ex
            Return ex2.Message
        End Try
    End Function

    ''' <summary>
    ''' Windowed mode with a zero back-buffer width and height and Format.Unknown makes Direct3D
    ''' take the size from the window's client area and the format from the current display mode.
    ''' Discard with Immediate presents without waiting for vertical sync.
    ''' </summary>
    Protected Sub InitPresentParams()
        m_presentParameters = New Microsoft.DirectX.Direct3D.PresentParameters()

        With m_presentParameters
            .EnableAutoDepthStencil = False
            .BackBufferCount = 1
            .DeviceWindow = Me
            .PresentationInterval = Microsoft.DirectX.Direct3D.PresentInterval.Immediate
            .SwapEffect = Microsoft.DirectX.Direct3D.SwapEffect.Discard
            .Windowed = True
            .BackBufferHeight = 0
            .BackBufferWidth = 0
            .BackBufferFormat = Microsoft.DirectX.Direct3D.Format.Unknown
        End With
    End Sub

    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged

    End Sub

    ''' <summary>
    ''' Uses Click rather than CheckedChanged, so the failure paths can set Checked to False in code
    ''' without running this handler again. On failure it falls back to the software renderer before
    ''' showing the message.
    ''' </summary>
    Private Sub CheckBox2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.Click
        Dim Msg As String

        Try
            If CheckBox2.Checked = True Then
                'init directX
                m_bExit = False

                m_bDirectX = True

                Msg = InitDirectX()
                If Msg <> "" Then
                    m_bExit = True
                    m_bDirectX = False

                    ClearDirectX()

                    CheckBox2.Checked = False

                    Render()

                    MsgBox(Msg)
                End If
            Else
                m_bExit = True
                m_bDirectX = False
                ClearDirectX()
                Render()
            End If

        Catch ex As System.IO.FileNotFoundException
            m_bExit = True
            m_bDirectX = False
            CheckBox2.Checked = False
            MsgBox("DirectX not available!")
        Catch ex As Exception
            m_bExit = True
            m_bDirectX = False
            CheckBox2.Checked = False
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Expects m_device to exist. It rebuilds the vertex buffer from the latest triangle buffer,
    ''' clears to white and draws the triangles in one call; for example, 12 triangles give 36
    ''' vertices and 36 \ 3 = 12 primitives.
    ''' </summary>
    Protected Sub RenderDirectX()
        Dim clearColor As Color
        clearColor = Color.White

        InitDataDirectX()

        With m_device
            .Clear(Microsoft.DirectX.Direct3D.ClearFlags.Target, clearColor, 1.0F, 0)

            .BeginScene()

            ' Set the new vertex format
            .VertexFormat = CustomVertex.TransformedColored.Format

            If m_bWireFrame = True Then
                m_device.RenderState.FillMode = Direct3D.FillMode.WireFrame
            Else
                m_device.RenderState.FillMode = Direct3D.FillMode.Solid
            End If


            ' Use the new vertex buffer
            .SetStreamSource(0, m_vb, 0)

            ' Draw the triangle
            .DrawPrimitives(PrimitiveType.TriangleList, 0, m_list.Length \ 3)

            .EndScene()

            .Present()
        End With
    End Sub


    ''' <summary>
    ''' One TransformedColored vertex for each corner of the triangles that the scanline render left
    ''' in the viewport for an external engine, in their drawing order, copied into a vertex buffer.
    ''' </summary>
    Protected Sub InitDataDirectX()
        Dim arTriangles() As N3Dv1.Gouraud2DTriangle = m_ViewPort.Gouraud2DTrianglesBuffer
        ReDim m_list(arTriangles.Length * 3 - 1)
        For i As Integer = 0 To arTriangles.Length - 1
            With arTriangles(i)
                ' The vertices are pre-transformed: X and Y are screen pixels, the Z value is kept
                ' for depth, and RHW is fixed at 1.
                m_list(i * 3) = New CustomVertex.TransformedColored(.V1X, .V1Y, .Z1, 1.0F, .C1)
                m_list(i * 3 + 1) = New CustomVertex.TransformedColored(.V2X, .V2Y, .Z2, 1.0F, .C2)
                m_list(i * 3 + 2) = New CustomVertex.TransformedColored(.V3X, .V3Y, .Z3, 1.0F, .C3)
            End With
        Next
        ' The buffer is replaced every frame, so the previous one is disposed first to free its
        ' device memory.
        If Not m_vb Is Nothing Then m_vb.Dispose()
        m_vb = New VertexBuffer(GetType(CustomVertex.TransformedColored), m_list.Length, m_device, Usage.WriteOnly, CustomVertex.TransformedColored.Format, Pool.Default)
        m_vb.SetData(m_list, 0, LockFlags.None)
    End Sub

    Protected Sub CancelResize(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' Setting Cancel stops the operation that raised the cancellable event.
        e.Cancel = True

        Trace.WriteLine("CancelResize")
    End Sub

    Protected Overridable Sub OnDeviceLost(ByVal sender As Object, ByVal e As System.EventArgs)

        Trace.WriteLine("OnDeviceLost")

    End Sub

    Protected Overridable Sub OnDeviceReset(ByVal sender As Object, ByVal e As System.EventArgs)

        Trace.WriteLine("OnDeviceReset")

        ' Redraws through the device after a reset, then pumps messages.
        RenderDirectX()
        Application.DoEvents()

    End Sub


    Private Sub onClose(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Runs together with Form1_Closed, which handles the same event.
        m_bExit = True

    End Sub

#End Region

    ''' <summary>
    ''' The label shows how many times Render was called since the previous tick.
    ''' </summary>
    Private Sub TimerFPS_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerFPS.Tick
        lblFPS.Text = m_FPS & " FPS"
        m_FPS = 0

        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Replaces the object stored under "Cubo1" with a torus whose first argument is 2 ^ (index +
    ''' 3): index 0 gives 8 and index 2, set by the constructor, gives 32. The constructor runs
    ''' before Load has created m_Scene, so that first change exits early.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

        Dim objPrimitive As N3Dv1.Primitive

        If m_Scene Is Nothing Then Exit Sub

        m_Scene.Objects.Remove("Cubo1")

        objPrimitive = New N3Dv1.Primitive

        m_Scene.Objects.Add(objPrimitive.Torus(2 ^ (ComboBox1.SelectedIndex + 3), 2000, 2000), "Cubo1")
        m_Scene.Objects("Cubo1").Position = New N3Dv1.Point3D(0, 0, -30000)
        m_Scene.Objects("Cubo1").Scale = New N3Dv1.Point3D(3.0F, 3.0F, 3.0F)


        ' Moves the m_objCubo1 event subscriptions to the new torus.
        m_objCubo1 = m_Scene.Objects("Cubo1")


        Render()
    End Sub

    Public Sub New()

        m_bAnimation = False

        m_bInitializeComponent = True
        ' Questa chiamata è richiesta dalla finestra di progettazione.
        InitializeComponent()
        ' Raises SelectedIndexChanged while m_Scene is still Nothing, which the handler ignores.
        ComboBox1.SelectedIndex = 2


        m_bInitializeComponent = False
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        m_bWireFrame = CheckBox1.Checked
        Render()
    End Sub

    ''' <summary>
    ''' Quaternion takes the next value, 2.
    ''' </summary>
    Private Enum AnimationType
        [Loop] = 1
        Quaternion
    End Enum
    Private Sub optLoop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optLoop.CheckedChanged
        m_AnimationType = AnimationType.[Loop]
    End Sub

    Private Sub optQuaternion_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optQuaternion.CheckedChanged
        m_AnimationType = AnimationType.Quaternion
    End Sub

    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox4.CheckedChanged
        ' InitializeComponent can raise this before m_Scene exists, hence the guard.
        If m_bInitializeComponent Then Exit Sub

        m_Scene.Lights("Luce").Visible = CheckBox4.Checked
        Render()
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        m_Loop = True
        ' AddHandler adds one more subscription on every call, in addition to the one made in
        ' Load.
        AddHandler System.Windows.Forms.Application.Idle, AddressOf OnApplicationIdle
    End Sub

    ''' <summary>
    ''' Runs until a message is waiting. Each pass rotates every object whose Animation flag is set,
    ''' renders once and sleeps 5 ms. dbT is elapsed ms / 2000, so at 1000 ms Theta = 0.5 * π = π/2.
    ''' For Each casts every member of Objects to N3DInterface.
    ''' </summary>
    Protected Sub OnApplicationIdle(ByVal sender As Object, ByVal e As EventArgs)

        Dim ElapsedTime As TimeSpan
        Dim objCubo As N3DInterface
        Dim dbT As Single
        Dim Theta As Single

        While AppIsIdle()
            For Each objCubo In m_Scene.Objects
                If objCubo.Animation = True Then
                    ElapsedTime = Date.Now - objCubo.StartAnimDate

                    dbT = (ElapsedTime.Seconds * 1000 + ElapsedTime.Milliseconds) / 2000

                    Theta = dbT * Math.PI

                    objCubo.QuaternionTransform = N3Dv1.Quaternion.Multiply(objCubo.StartQuaternion, N3Dv1.Quaternion.BuildByAxis(Theta, objCubo.Direction.X, objCubo.Direction.Y, objCubo.Direction.Z))

                    ' The flag is cleared on the first pass after 2000 ms, leaving the orientation
                    ' computed on that pass.
                    If ElapsedTime.Seconds * 1000 + ElapsedTime.Milliseconds > 2000 Then
                        objCubo.Animation = CBool(False)
                    End If
                End If
            Next

            Render()
            ' The 5 ms sleep keeps the loop from spinning at full speed while it waits for the
            ' next frame.
            System.Threading.Thread.Sleep(5)
        End While
    End Sub

    ''' <summary>
    ''' True when PeekMessage, with no window or message filter, finds nothing in this thread's
    ''' queue.
    ''' </summary>
    Protected Function AppIsIdle() As Boolean
        Dim msg As New Form1.MessageStruct

        Return PeekMessage(msg, IntPtr.Zero, 0, 0, 0) = 0
    End Function

End Class
