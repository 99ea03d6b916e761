' Shows a 3D scene in a viewer control and lets the user rotate the picked object with a rotation
' gadget, change its material, colour and mesh detail, and raytrace a second object into a picture
' box. Viewer mouse events go through Editor_Selected, StartAction and Action to the shared
' m_RotationXY editor. Its onAction event, and every setting change, ends in Render.
' m_InitializingControls blocks rendering and control handlers while controls are being set up.
' m_Exit and m_bCloseAfterRender link the STOP button and form closing to the raytracing
' callbacks. Shown calls InitScene with the controls disabled before anything can use m_Scene.
Imports N3Dv1
Imports N3DEditing
Imports System.Drawing
Imports System.Windows.Forms
Public Class frmViewer
    Dim m_Disposed As Boolean = False
    Public Const cstMaxPosition As Integer = 2000000000
    Public Const cstDistanceOrtho As Integer = 2000000
#Region "Variabili N3D"
#Region "Variabili N3D di Scene"
    Private WithEvents m_Scene As Scene
    Private WithEvents m_ShapeMeshInstance As N3DShape.MeshInstance
    Private m_RTParam As Scene.RT_Parameters = Nothing
#End Region
    ''' <summary>
    ''' Set by STOP and by form closing; m_Scene_onRaytracing turns it into Cancel on its next
    ''' callback.
    ''' </summary>
    Dim m_Exit As Boolean
    ''' <summary>
    ''' Set when the form is closed mid-render; cmdRT_Click closes the form once RayTracing returns.
    ''' </summary>
    Dim m_bCloseAfterRender As Boolean

#End Region
    ''' <summary>
    ''' Starts True so Render and the combo handlers do nothing until the constructor has set the
    ''' combos' starting indexes.
    ''' </summary>
    Dim m_InitializingControls As Boolean = True
    Dim m_NumCameras As Integer = 1
    Dim m_iInstancesCount As Integer = 0
    ''' <summary>
    ''' Scales the frame count in Animation: at 1 there are 1000 frames of 0.36 degrees each, at 2
    ''' there are 2000 frames of 0.18 degrees each.
    ''' </summary>
    Dim m_sAnimRisoluzione As Single = 1
    Private m_Action As ActionType
    Dim m_FPS As Integer
    Dim m_bRandomPosition As Boolean = True
    Dim m_bShadow As Boolean = False
    Dim m_ShadowDetail As Integer = 256
    ''' <summary>
    ''' True while a raytrace is being set up, so Form1_Resize leaves the viewer and picRT sizes
    ''' alone while the viewport is bound to picRT.
    ''' </summary>
    Dim m_bNoResize As Boolean = False
#Region "Editing N3D"
    ''' <summary>
    ''' One editor instance is reused: it is added under the key "RotationXY" and linked to
    ''' whichever object was picked last.
    ''' </summary>
    Private WithEvents m_RotationXY As New N3DEditing.N3DRotationXY


#End Region
    Private m_NodeSingleToColor As New N3Dv1.N3DNode.SingleToColor
    Private m_FilterNoise As New N3Dv1.N3DFilter.Noise3D

#Region "Mouse Event"
#Region "Editors"
    '-- RotationXY

    Private Sub InitEditorInstances()
        ' Sets the guard while editors are removed so that Render and combo handlers called
        ' meanwhile return at once.
        If m_InitializingControls = True Then Exit Sub
        m_InitializingControls = True

        Dim objInstance As N3DInstance.BaseInstance
        ' Removes every instance whose type is in the N3DEditing namespace, which leaves only
        ' scene content.
        For Each objInstance In m_Scene.AllInstances

            If objInstance.GetType.Namespace.ToString = "N3DEditing" Then
                m_Scene.AllInstances.Remove(objInstance.Key)
            End If
        Next
        m_InitializingControls = False


    End Sub
#End Region


    Private m_MyAction As MyAction = MyAction.none
    ''' <summary>
    ''' Resets m_MyAction on every selection; Editor_Selected, which handles the same event and is
    ''' also called from InstanceSelected, sets it again when the pick is the gadget itself.
    ''' </summary>
    Private Sub m_objScene_onSelection(ByVal Item As N3Dv1.N3DInstance.BaseInstance) Handles m_Scene.onSelection
        m_MyAction = MyAction.none
        If Not Item Is Nothing Then
            ' A plain object was picked: the gadget is moved onto it. Picking the gadget skips
            ' this, so the gadget stays linked to its current object.
            If Item.GetType.Namespace <> "N3DEditing" Then
                ' Removing first keeps at most one gadget under the key "RotationXY" before it is
                ' added again.
                m_Scene.AllInstances.Remove("RotationXY")

                Select Case m_Action
                    Case ActionType.Rotate

                        m_RotationXY.InstanceLinked = Item
                        m_Scene.AllInstances.Add(m_RotationXY, "RotationXY")
                        m_MyAction = MyAction.RotationXY
                End Select
            End If
        Else
            ' An empty pick detaches the gadget and leaves m_MyAction as none, so later drags do
            ' nothing.
            m_Scene.AllInstances.Remove("RotationXY")
            m_RotationXY.InstanceLinked = Nothing

        End If

    End Sub
    Private Sub Editor_Selected(ByVal Item As N3Dv1.N3DInstance.BaseInstance) Handles m_Scene.onSelection
        If Not Item Is Nothing Then
            If Item.GetType.Namespace = "N3DEditing" Then
                Select Case m_Action
                    Case ActionType.Rotate
                        If Item.Equals(m_RotationXY) Then m_MyAction = MyAction.RotationXY
                End Select
            End If
        End If

    End Sub

    Private Sub N3DViewer1_onRender() Handles N3DViewer1.onRender

    End Sub

    Private Sub N3DViewers_SceneChanged() Handles N3DViewer1.SceneChanged
        Render()
    End Sub

    ''' <summary>
    ''' Order matters: Editor_Selected must set m_MyAction before StartAction checks it. The camera
    ''' comes from the viewer that raised the event, so sender must be a GalroFen.N3DViewer.
    ''' </summary>
    Private Sub N3DViewers_InstanceSelected(ByVal sender As Object, ByVal Instance As N3Dv1.N3DInstance.BaseInstance, ByVal e As System.Windows.Forms.MouseEventArgs) Handles N3DViewer1.InstanceSelected
        Editor_Selected(Instance)
        Render()
        StartAction(e, DirectCast(sender, GalroFen.N3DViewer).Camera)
    End Sub

    Private Sub N3DViewers_InstanceSelectedMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles N3DViewer1.InstanceSelectedMove
        Action(e)
    End Sub

    Private Sub N3DViewers_InstanceUnSelected() Handles N3DViewer1.InstanceUnSelected
        Render()
    End Sub

    Private Sub N3DViewers_onSelection() Handles N3DViewer1.onSelection
        Render()
    End Sub

    Private Sub Editors_BeforeDispose(ByVal source As N3DDispose, ByRef bCancel As Boolean) Handles m_RotationXY.BeforeDispose
        ' Cancels disposal of the shared editor until m_Disposed is set, so it can be added to the
        ' scene again on a later selection.
        If Not m_Disposed Then
            bCancel = True
        End If
    End Sub

    Private Sub Editors_onAction() Handles m_RotationXY.onAction
        Render()
    End Sub

    ''' <summary>
    ''' Acts only for the left button in Rotate mode when the gadget is active and linked. It starts
    ''' the drag, then rescales the gadget to the given camera.
    ''' </summary>
    Private Sub StartAction(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal Camera As N3DInstance.Camera)
        If e.Button = MouseButtons.Left Then
            Select Case m_Action
                Case ActionType.Rotate
                    If m_MyAction = MyAction.RotationXY AndAlso m_RotationXY.InstanceLinked IsNot Nothing Then
                        m_RotationXY.StartAction(e, Camera)
                        m_RotationXY.RescaleToScreen(Camera)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Passes mouse moves to the gadget under the same conditions as StartAction; the gadget's
    ''' onAction then triggers Render.
    ''' </summary>
    Private Sub Action(ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            Select Case m_Action
                Case ActionType.Rotate
                    If m_MyAction = MyAction.RotationXY AndAlso m_RotationXY.InstanceLinked IsNot Nothing Then
                        m_RotationXY.Action(e)
                    End If
            End Select
        End If
    End Sub


    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        m_InitializingControls = True
        cmbDefinition.SelectedIndex = 2
        ' Index 1 is Ashikhmin in the cmbMaterial_SelectedIndexChanged mapping.
        cmbMaterial.SelectedIndex = 1
        m_InitializingControls = False
        Me.DoubleBuffered = True
        m_Action = ActionType.Rotate
        m_NumCameras = 1

        N3DViewer1.Parent = Me
        m_iInstancesCount = 0
        ' The Resize raised inside InitializeComponent comes before the form scales its controls.
        Form1_Resize(Me, EventArgs.Empty)

    End Sub


    ''' <summary>
    ''' Of these values, only none and RotationXY are ever set or tested here.
    ''' </summary>
    Private Enum MyAction
        none = 0
        RotationX = 1
        RotationY = 2
        RotationZ = 3
        RotationXY = 4
        TranslationX = 5
        TranslationY = 6
        TranslationXY = 7
        Quaternion = 8

    End Enum
    Private Enum ActionType
        Rotate = 1
        Move = 2
        Quaternion = 3
    End Enum


#Region "Render"
    Private Sub frmViewer_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        ' Input stays disabled while InitScene builds m_Scene, so no handler sees a half-built
        ' scene. cmdViewer stays disabled because the viewer is already showing.
        N3DViewer1.Enabled = False
        cmbDefinition.Enabled = False
        cmbMaterial.Enabled = False
        cmdMaterialColor.Enabled = False
        cmdViewer.Enabled = False
        cmdRT.Enabled = False

        Me.InitScene()

        N3DViewer1.Enabled = True
        cmbDefinition.Enabled = True
        cmbMaterial.Enabled = True
        cmdMaterialColor.Enabled = True
        cmdRT.Enabled = True

        N3DViewer1.SpeedUp_ByDirectX()


    End Sub

    ''' <summary>
    ''' Camera index 0 or 1 renders N3DViewer1; any other index only pumps messages. Errors are
    ''' shown in a message box rather than escaping the event handler that called Render.
    ''' </summary>
    Private Sub Render(Optional ByVal lCameraIndex As Integer = 0)
        Static lRenderCount As Integer = 0
        If m_InitializingControls = True Then Exit Sub
        Try
            lRenderCount += 1
            If lCameraIndex = 0 Or lCameraIndex = 1 Then
                N3DViewer1.Render()
            End If
            ' Lets queued input be handled between frames, for example during the Animation loop
            ' or while dragging.
            Application.DoEvents()
        Catch ex As Exception
            MsgBox("Exception=" & ex.Message, MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Turns object 1 about X in steps and renders each frame, counting frames in m_FPS. It then
    ''' puts back the saved rotation, so the view ends where it started.
    ''' </summary>
    Private Sub Animation()
        m_FPS = 0
        Application.DoEvents()
        Dim ang As Point3D = m_Scene.Objects(1).Rotation
        Dim DataStart As Date = Now

        For l As Integer = 1 To 1000 * m_sAnimRisoluzione
            ' Example at resolution 1: l = 250 gives 360 / 1000 * 250 = 90 degrees, and l = 1000
            ' gives a full turn. Y and Z are kept.
            m_Scene.Objects(1).Rotation = New Point3D(360 / 1000 / m_sAnimRisoluzione * l, ang.Y, ang.Z)
            m_FPS += 1
            Render()
        Next

        m_Scene.Objects(1).Rotation = ang
        Render()

    End Sub

#End Region

#Region "Resize"
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.WindowState = FormWindowState.Minimized = True Then Exit Sub
        If m_bNoResize = True Then Exit Sub
        ' The viewer fills the width and runs from its top edge down to the status strip. With
        ' ClientSize height 600, viewer Y 40 and strip height 22, its height is 538.
        N3DViewer1.Size = New Size(Me.ClientSize.Width, Me.ClientSize.Height - N3DViewer1.Location.Y - StatusStrip1.Size.Height)
        ' picRT is laid exactly over the viewer, so the raytraced image takes the same place and
        ' size.
        picRT.Location = N3DViewer1.Location
        picRT.Size = N3DViewer1.Size

    End Sub

#End Region


    Private Sub cmbMaterial_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMaterial.SelectedIndexChanged
        If m_InitializingControls = True Then Exit Sub
        If m_Scene Is Nothing Then Exit Sub

        ' Acts on the selected instance, or on the first object when nothing is selected.
        Dim objInstance As N3DInstance.BaseInstance = Nothing
        If m_Scene.AllInstances.SelectedItem Is Nothing Then
            If m_Scene.Objects.Count > 0 Then objInstance = m_Scene.Objects(1)
        Else
            objInstance = m_Scene.AllInstances.SelectedItem
        End If
        If objInstance Is Nothing = False Then
            ' Indexes outside 0 to 3 leave the material as it is but still render.
            Select Case cmbMaterial.SelectedIndex
                Case 0
                    objInstance.Material = m_Scene.Materials("Phong")
                Case 1
                    objInstance.Material = m_Scene.Materials("Ashikhmin")
                Case 2
                    objInstance.Material = m_Scene.Materials("BlinnOrenNayar")
                Case 3
                    objInstance.Material() = m_Scene.Materials("PhongNoise")
            End Select

        End If
        Render()
    End Sub

    Private Sub cmbDefinition_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDefinition.SelectedIndexChanged
        If m_InitializingControls = True Then Exit Sub
        If m_Scene Is Nothing Then Exit Sub

        ' Object 1 must have a Nurbs shape, and the selected item must parse as an integer detail
        ' level.
        DirectCast(m_Scene.Objects(1).Shape, N3DShape.Nurbs).Detail = CInt(cmbDefinition.SelectedItem)
        ' Group-separated count with no decimals, so 1234567 is shown as 1,234,567 in a culture
        ' using commas.
        lblPoligons.Text = "Poligons: " & FormatNumber(DirectCast(m_Scene.Objects(1).Shape, N3DShape.IMeshAttributes).PoligonsCount, 0, , , TriState.True)
        Render()
    End Sub

    Private Sub cmdMaterialColor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMaterialColor.Click
        If Me.ColorDialog1.ShowDialog() = DialogResult.OK Then
            ' The scene check comes after the dialog, so a cancelled dialog does nothing at all.
            If m_Scene Is Nothing Then Exit Sub

            Dim objInstance As N3Dv1.N3DInstance.BaseInstance = Nothing
            If m_Scene.AllInstances.SelectedItem Is Nothing Then
                If m_Scene.Objects.Count > 0 Then objInstance = m_Scene.Objects(1)
            Else
                objInstance = m_Scene.AllInstances.SelectedItem
            End If
            If objInstance Is Nothing = False Then
                ' With a material, the colour goes into its colour map input; otherwise the
                ' instance's own colour is set.
                If objInstance.Material Is Nothing = False Then

                    objInstance.Material.ColorMap.InConnection.SetValue(N3DColor.ColorF.BuildByColor(Me.ColorDialog1.Color))
                Else
                    objInstance.Color = N3DColor.ColorF.BuildByColor(Me.ColorDialog1.Color)
                End If

            End If
            Render()
        End If
    End Sub



#End Region


#Region "Raytracing"

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Always set, so a running render cancels at its next onRaytracing callback.
        m_Exit = True
        ' A running render still uses the viewer's buffers: the window closes once it has stopped.
        If cmdRT.Text = "STOP" Then
            m_bCloseAfterRender = True
            e.Cancel = True
        End If

    End Sub

    Private Sub cmdRT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRT.Click
        ' A second click while rendering arrives through DoEvents inside the first click's
        ' RayTracing call. It only raises m_Exit, and the first call then finishes.
        If Me.cmdRT.Text = "STOP" Then
            m_Exit = True
            Exit Sub
        End If
        m_bNoResize = True
        cmdRT.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        cmdViewer.Enabled = False
        N3DViewer1.Visible = False
        picRT.Visible = True

        ' Object 1 is shown in the viewer and object 2 is the one raytraced; only one of them is
        ' visible and renderable at a time.
        m_Scene.Objects(1).Visible = False
        m_Scene.Objects(1).CanRender = False
        m_Scene.Objects(2).Visible = True
        m_Scene.Objects(2).CanRender = True
        lblPoligons.Text = "Poligons: " & FormatNumber(DirectCast(m_Scene.Objects(2).Shape, N3DShape.IMeshAttributes).PoligonsCount(), 0, , , TriState.True)

        ' A fixed border and no maximize button keep picRT the size of the bound viewport during
        ' the render.
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False


        Dim start As Date
        If Me.cmdRT.Text = "STOP" Then
            m_Exit = True
        Else
            Me.cmdRT.Text = "STOP"
            m_Exit = False

            lblStatus.Text = "Precalculating..."
            lblRayNumber.Text = "Ray Count:"
            Application.DoEvents()

            start = Now
            ' Copies the viewer's current rotation so the raytrace shows the same pose.
            m_Scene.Objects(2).Rotation = m_Scene.Objects(1).Rotation


            m_RTParam.Antialiasing = Scene.RTAntiAliasingEnum.None
            m_RTParam.AntialiasThreshold = ThreeStates.Low

            ' The camera viewport draws into picRT's surface, and picRT_Paint redraws from
            ' ViewPort.Image later.
            CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort.SetScreen(picRT.CreateGraphics(), 0, 0, False)
            Application.DoEvents()
            m_bNoResize = False
            m_Scene.RayTracing(CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort)

        End If
        cmdRT.Enabled = True
        Me.Cursor = Cursors.Default
        ' Elapsed time comes from Get_Milliseconds, divided by 1000 and shown with two decimals.
        lblStatus.Text = "Time: " & FormatNumber(CSng(Get_Milliseconds(Now - start) / 1000), 2) & " sec"
        lblRayNumber.Text = "Ray Count: " & FormatNumber(N3Dv1.Ray.TotalCount, 0, , , TriState.True)

        ' Resetting the text from STOP means a later FormClosing is no longer cancelled, so the
        ' Close below goes through.
        cmdRT.Text = "     RENDER      1.6 billion polygons "
        cmdViewer.Enabled = True
        Application.DoEvents()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        If m_bCloseAfterRender Then Me.Close()
    End Sub

    ''' <summary>
    ''' Undoes the raytrace layout: object 1 returns, the form can be resized again, and this button
    ''' is disabled until the next render.
    ''' </summary>
    Private Sub cmdViewer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdViewer.Click
        picRT.Visible = False

        m_Scene.Objects(1).Visible = True
        m_Scene.Objects(1).CanRender = True

        m_Scene.Objects(2).Visible = False
        m_Scene.Objects(2).CanRender = False
        lblPoligons.Text = "Poligons: " & FormatNumber(DirectCast(m_Scene.Objects(1).Shape, N3DShape.IMeshAttributes).PoligonsCount, 0, , , TriState.True)

        Me.MaximizeBox = True
        Me.FormBorderStyle = FormBorderStyle.Sizable
        N3DViewer1.Visible = True
        cmdViewer.Enabled = False
        Render()
    End Sub

    ''' <summary>
    ''' Redraws the last raytraced image after picRT is invalidated; it skips the draw if the scene,
    ''' camera 1, its viewport or the image is still missing.
    ''' </summary>
    Private Sub picRT_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picRT.Paint
        If m_Scene Is Nothing Then Exit Sub
        If m_Scene.Cameras(1) Is Nothing Then Exit Sub
        If CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort Is Nothing Then Exit Sub

        If CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort.Image Is Nothing = False Then
            e.Graphics.DrawImage(CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort.Image, 0, 0)
        End If

    End Sub

    Private Sub m_Scene_onPrecalcRaytracing(ByRef Percentage As Single, ByRef OcreeNodes As Integer) Handles m_Scene.onPrecalcRaytracing
        lblStatus.Text = "Precalc... " & FormatNumber(Percentage, 2) & "%"
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Each callback draws the partial image so far and re-enables cmdRT, so it can be pressed as
    ''' STOP. Cancel is raised once m_Exit is set.
    ''' </summary>
    Private Sub m_Scene_onRaytracing(ByRef Cancel As Boolean) Handles m_Scene.onRaytracing

        cmdRT.Enabled = True

        Dim grf As Graphics = picRT.CreateGraphics()
        grf.DrawImage(CType(m_Scene.Cameras(1), N3DInstance.BaseCamera).ViewPort.Image, 0, 0)


        lblStatus.Text = "Rendering..."
        lblRayNumber.Text = "Ray Count: " & FormatNumber(N3Dv1.Ray.TotalCount, 0, , , TriState.True)

        If m_Exit Then
            Cancel = True
        End If
    End Sub
#End Region

#Region "Utility"
    ''' <summary>
    ''' Adds up the parts of the span below a day. Example: 1 min 2.5 s gives 500 + 2*1000 + 1*60000
    ''' = 62500.
    ''' </summary>
    Private Function Get_Milliseconds(ByVal objTime As System.TimeSpan) As Integer
        With objTime
            Return .Milliseconds + .Seconds * 1000 + .Minutes * 60 * 1000 + .Hours * 60 * 60 * 1000
        End With
    End Function

    ''' <summary>
    ''' Shows mesh precalculation progress and pumps messages so the form stays responsive.
    ''' </summary>
    Private Sub m_ShapeMeshInstance_onPrecalcRaytracing(ByRef Percentage As Integer) Handles m_ShapeMeshInstance.onPrecalcRaytracing
        lblStatus.Text = "Precalculating " & Percentage & "%"
        Application.DoEvents()
    End Sub


#End Region

End Class
