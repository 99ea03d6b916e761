' Mouse-driven editors that turn a linked instance: a trackball rotation built from quaternions, a
' single-axis rotation on a torus handle, and a cube marker for selection. A caller starts a drag
' with StartAction, passing a camera or a viewport, then feeds each mouse move to Action. The base
' class routes both calls to the subclass's StartAction and SetAction overrides and raises
' onAction after every move. The start call records the mouse point and the instance's current
' rotation, which later moves are measured against, so it must come before any move.
Imports N3Dv1.Matrix4
Imports N3Dv1.N3DShape
Imports N3Dv1

Imports System.Math
Imports System.Windows.Forms

Public MustInherit Class N3DAction
    Inherits N3Dv1.N3DEditing.N3DEditor
    Public Event onAction()

    Friend MustOverride Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As ViewPort, ByVal Source As N3DElement.BaseElement)
    Friend MustOverride Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3DElement.BaseElement)

    ''' <summary>
    ''' Does nothing, not even rescaling, when no instance is linked; otherwise the subclass records
    ''' its start state before the editor is rescaled to the viewport.
    ''' </summary>
    Public Sub InitializeAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As ViewPort, ByVal Source As N3DElement.BaseElement)
        If m_InstanceLinked Is Nothing Then Exit Sub
        StartAction(EventArgs, objViewPort, Source)
        RescaleToScreen(objViewPort)
    End Sub
    ''' <summary>
    ''' onAction is raised after every SetAction, even when the override returned early without
    ''' changing anything.
    ''' </summary>
    Public Sub Action(ByVal EventArgs As System.EventArgs, ByVal Source As N3DElement.BaseElement)
        SetAction(EventArgs, Source)
        RaiseEvent onAction()
    End Sub

    ''' <summary>
    ''' The handle the drag of StartAction(EventArgs, Camera) started on.
    ''' </summary>
    Private m_ActionSource As N3DElement.BaseElement

    ''' <summary>
    ''' Starts a drag on the camera's viewport, as a program does from its viewer: on the nearest
    ''' of this editor's handles under the mouse, or on the editor itself when none is.
    ''' </summary>
    Public Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objCamera As N3DInstance.BaseCamera)
        ' The event data must be MouseEventArgs; any other type fails at this conversion.
        Dim e As MouseEventArgs = EventArgs
        ' Defaults to the editor itself, so a click that hits no handle still starts a drag.
        m_ActionSource = Me
        ' Takes the first hit, in the order HitTest returns them, that is this editor or one of
        ' its children; hits on other instances are passed over.
        For Each objHit As InstanceHitted In objCamera.HitTest(e.X, e.Y, objCamera.ViewPort.ScreenSize)
            If objHit.Instance.Equals(Me) OrElse Children.Contains(objHit.Instance) Then
                m_ActionSource = objHit.Instance
                Exit For
            End If
        Next
        InitializeAction(EventArgs, objCamera.ViewPort, m_ActionSource)
    End Sub

    ''' <summary>
    ''' Moves the drag started by StartAction(EventArgs, Camera).
    ''' </summary>
    Public Sub Action(ByVal EventArgs As System.EventArgs)
        ' Moves that arrive before any StartAction(EventArgs, Camera) are ignored.
        If m_ActionSource Is Nothing Then Exit Sub
        Action(EventArgs, m_ActionSource)
    End Sub

    Public Overloads Sub RescaleToScreen(ByVal objCamera As N3DInstance.BaseCamera)
        RescaleToScreen(objCamera.ViewPort)
    End Sub

End Class

Public Class N3DQuaternion
    Inherits N3DAction
   
    ''' <summary>
    ''' Viewport of the current drag; SetAction does nothing while it is Nothing, as after
    ''' construction, Clear or Dispose.
    ''' </summary>
    Private m_objViewPort As ViewPort
    Private m_Matrix As Matrix4

    ''' <summary>
    ''' Mouse point of the previous move, in pixels; each move rotates by the step from here and
    ''' then replaces it.
    ''' </summary>
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    Private m_H As Integer
    Private m_W As Integer

    ''' <summary>
    ''' curquat is the accumulated rotation written to the linked instance; lastquat holds only the
    ''' latest step.
    ''' </summary>
    Private curquat As Quaternion
    Private lastquat As Quaternion
    ''' <summary>
    ''' Trackball radius in the normalized [-1, 1] screen space, recomputed on every trackball call
    ''' from the handle's 2D width.
    ''' </summary>
    Private TRACKBALLSIZE As Single = 0.5F

    Public Sub New()
        Initialize()
    End Sub
    Private Sub Initialize()
        Try
            m_objViewPort = Nothing
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
   
    ''' <summary>
    ''' The viewport is released only once; m_Disposed is set after the base call, so a second
    ''' Dispose skips the release.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            m_objViewPort = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
    ''' <summary>
    ''' Seeds curquat from the instance, so the drag continues from its present orientation; width
    ''' and height are cached for the normalizing functions.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As ViewPort, ByVal Source As N3DElement.BaseElement)
        m_objViewPort = objViewPort
        curquat = m_InstanceLinked.QuaternionTransform
        Dim pnt As MouseEventArgs = EventArgs
        m_pntOldX = pnt.X
        m_pntOldY = pnt.Y
        m_H = m_objViewPort.Height
        m_W = m_objViewPort.Width
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3DElement.BaseElement)
        If m_InstanceLinked Is Nothing Then Exit Sub
        If m_objViewPort Is Nothing Then Exit Sub

        Dim pnt As MouseEventArgs = EventArgs

        ' Both the previous and the current point are mapped to [-1, 1] before the step rotation
        ' is built.
        lastquat = trackball(RangeOfOneX(m_pntOldX), RangeOfOneY(m_pntOldY), RangeOfOneX(pnt.X), RangeOfOneY(pnt.Y))

        ' The step goes on the left of the accumulated rotation; the new point then becomes the
        ' reference for the next move.
        curquat = Quaternion.Multiply(lastquat, curquat)

        m_pntOldX = pnt.X
        m_pntOldY = pnt.Y
        m_InstanceLinked.QuaternionTransform = curquat
    End Sub

    ''' <summary>
    ''' Maps a pixel column to [-1, 1]: with width 800, x = 0 gives -1, 400 gives 0 and 800 gives 1.
    ''' </summary>
    Private Function RangeOfOneX(ByVal sInput As Single) As Single
        Return ((2 * sInput) - m_W) / m_W
    End Function
    ''' <summary>
    ''' Equal to (2y - H) / H: with height 600, y = 0 gives -1 and 600 gives 1, so the top of the
    ''' viewport is negative.
    ''' </summary>
    Private Function RangeOfOneY(ByVal sInput As Single) As Single
        Return -((m_H - (2 * sInput)) / m_H)
    End Function
   
    Protected Overrides Sub CreateMesh()
        m_Name = "Quaternion"
        SetShapeNoConnection(New N3DShape.Primitive.Sphere(16))
        Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.Black)
    End Sub
    ''' <summary>
    ''' Builds the rotation that carries screen point p1 to p2 on a virtual ball centred on the
    ''' perspective centre; equal points give a zero-angle rotation.
    ''' </summary>
    Private Function trackball(ByVal p1x As Single, ByVal p1y As Single, ByVal p2x As Single, ByVal p2y As Single) As Quaternion
        If ((p1x = p2x) And (p1y = p2y)) Then
            'zero rotation
            Return Quaternion.BuildByAxis(0, 0, 0, 0)
        Else
            Dim p1, p2 As N3Dv1.Point3D
            Dim ptCenter As N3Dv1.PointF2D
            Dim sA As Single '(in radians).
            Dim sT As Single
            Dim p3 As Point3D
            Dim sMat As N3Dv1.Matrix4

            ' The perspective centre is converted to the same [-1, 1] space so that both points
            ' can be taken relative to it.
            ptCenter = get_PerspectiveCenter()
            ptCenter.X = RangeOfOneX(ptCenter.X)
            ptCenter.Y = RangeOfOneY(ptCenter.Y)

            p1x -= ptCenter.X
            p1y -= ptCenter.Y
            p2x -= ptCenter.X
            p2y -= ptCenter.Y

            Dim s As Single

            ' When this editor's own 2D bound holds exactly these extreme values, the width of the
            ' linked instance's bound is used instead.
            If (Shape.Bound2D.XMax = -10000000.0F) And (Shape.Bound2D.XMin = 10000000.0F) Then
                s = m_InstanceLinked.Shape.Bound2D.XMax - m_InstanceLinked.Shape.Bound2D.XMin
            Else
                s = Shape.Bound2D.XMax - Shape.Bound2D.XMin
            End If
            ' The ball radius scales with that width: a width of 300 on an 800-pixel viewport
            ' gives 300 / (800 / 1.5) = 0.5625.
            TRACKBALLSIZE = s / (m_W / 1.5)
            'First, figure out z-coordinates for projection of P1 and P2 to
            'deformed sphere
            p1.X = p1x 'indipendent
            p1.Y = p1y 'indipendent
            p1.Z = tb_project_to_sphere(TRACKBALLSIZE, p1x, p1y)

            p2.X = p2x 'indipendent
            p2.Y = p2y 'indipendent
            p2.Z = tb_project_to_sphere(TRACKBALLSIZE, p2x, p2y)

            ' The product of the two ball points gives the rotation axis, still in screen space.
            p3 = p2 * p1

            ' Before normalizing, the axis is mapped through the inverse of the instance's
            ' hierarchy rotation and then through the camera rotation.
            sMat = m_InstanceLinked.HierarchyTransform.RotationOnlyChild * m_InstanceLinked.HierarchyTransform.RotationNoQuaternion
            sMat.Inverse(sMat)
            sMat *= m_objViewPort.Camera.CameraTransform.Rotation

            p3 = sMat.VertexMultiply(p3)

            p3.Normalize()

            '''Figure out how much to rotate around that axis.
            p1 = p1 - p2

            '''Avoid problems with out-of-control values...
            sT = p1.Length / (2 * TRACKBALLSIZE)

            ' The angle grows with the chord between the two ball points: with radius 0.5 and a
            ' chord of 0.5, sT = 0.5 and sA = 2 * Asin(0.5), about 1.047 radians. The clamp keeps
            ' Asin inside its domain on long drags.
            If sT > 1 Then sT = 1
            If sT < -1 Then sT = -1
            sA = 2 * Asin(sT)
            Return Quaternion.BuildByAxis(sA, p3.X, p3.Y, p3.Z)
        End If
    End Function
    ''' <summary>
    ''' Gives a screen point's depth on a sphere of radius r near the centre and on the surface z =
    ''' r² / (2d) farther out. Both give r / √2 at d = r / √2, so the surface has no step. With r =
    ''' 0.5, d = 0.3 lies inside and z = 0.4, while d = 1 gives 0.125.
    ''' </summary>
    Private Function tb_project_to_sphere(ByVal r As Single, ByVal X As Single, ByVal Y As Single) As Single
        Dim d, T, z As Single
        Dim sA As Single
        d = Sqrt(X * X + Y * Y)
        If d < r * 0.707106781186548 Then
            '''Inside sphere
            z = Sqrt(r * r - d * d)
        Else
            T = r / 1.4142135623731
            z = T * T / d
        End If
        sA = z
        Return sA
    End Function

End Class
Public Class N3DRotationX
    Inherits N3DAction
   
    Private m_sAngX As Single
    Private m_sAngY As Single
    Private m_sAngZ As Single
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer
 
    ''' <summary>
    ''' Captures the start angles and mouse point once; later moves are offsets from this point, not
    ''' from the previous move.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As ViewPort, ByVal Source As N3DElement.BaseElement)
        m_sAngX = m_InstanceLinked.Rotation.X
        m_sAngY = m_InstanceLinked.Rotation.Y
        m_sAngZ = m_InstanceLinked.Rotation.Z

        Dim pnt As MouseEventArgs = EventArgs
        m_pntOldX = pnt.X
        m_pntOldY = pnt.Y
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3DElement.BaseElement)
        Dim pnt As MouseEventArgs = EventArgs
        Dim sAngX As Single
        Dim sAngY As Single
        Dim sDiffX As Integer
        Dim sDiffY As Integer

        sDiffX = pnt.X - m_pntOldX
        ' Y is negated so that dragging upward gives a positive offset.
        sDiffY = -(pnt.Y - m_pntOldY)

        ' Each pixel of offset becomes one degree and is wrapped into [0, 360), so an offset of
        ' -30 becomes 330.
        sAngY = modCommons.ModSingle2(sDiffY, 360)
        If sAngY < 0 Then sAngY = 360 + sAngY
        sAngX = modCommons.ModSingle2(sDiffX, 360)
        If sAngX < 0 Then sAngX = 360 + sAngX

        ' Both offsets turn the Y angle: starting at 10 degrees, dx = 20 and dy = -5 give 20 + 355
        ' + 10 = 385, which wraps to 25.
        sAngX = modCommons.ModSingle2(sAngX + sAngY + m_sAngY, 360)

        ' Only the Y component changes; X and Z keep the values held when the drag started.
        m_InstanceLinked.Rotation = New Point3D(m_sAngX, sAngX, m_sAngZ)
    End Sub
  
    ''' <summary>
    ''' Left empty, so this handle does nothing here.
    ''' </summary>
    Protected Overrides Sub Refresh_InstanceLinked_Attributes()

    End Sub
   
    Protected Overrides Sub CreateMesh()
        m_Name = "RotationX"
        m_strKey = m_Name
        SetShapeNoConnection(New N3DShape.Primitive.Torus(32, 16, 3500, 200))
        Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.Red)
    End Sub

    ''' <summary>
    ''' Highlights the torus yellow while the mouse is over it; MouseLeave restores the red set in
    ''' CreateMesh.
    ''' </summary>
    Private Sub N3DRotationX_MouseEnter(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs) Handles MyBase.MouseEnter
        Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.Yellow)
    End Sub

    Private Sub N3DRotationX_MouseLeave(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs) Handles MyBase.MouseLeave
        Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.Red)
    End Sub
End Class

Public Class N3DSelection : Inherits N3Dv1.N3DEditing.N3DEditor
    ''' <summary>
    ''' Shows the selection as a red cube; the temporary Primitive is used only to fetch that cube
    ''' mesh.
    ''' </summary>
    Protected Overrides Sub CreateMesh()
        Dim objPrimitive As New Primitive
        Shape = objPrimitive.CubeMesh
        objPrimitive = Nothing
        Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Red)
    End Sub

End Class
