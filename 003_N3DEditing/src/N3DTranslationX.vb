' Bar handle that a horizontal drag uses to move the linked instance. StartAction records the
' start position, the viewport and the pointer position. SetAction turns the horizontal pixel
' offset into a move through the viewport camera and adds that move to the recorded start
' position. This makes each mouse move absolute to the drag start.
Imports N3Dv1.Point3D
Public Class N3DTranslationX
    Inherits N3DAction


    ''' <summary>
    ''' Saved by StartAction because SetAction gets no viewport and needs its camera.
    ''' </summary>
    Dim m_objViewPort As N3Dv1.ViewPort
    Dim m_sPosX As Single
    Dim m_sPosY As Single
    Dim m_sPosZ As Single
    Dim m_pntOldX As Integer
    Dim m_pntOldY As Integer

    Public Sub New()
        MyBase.New()
    End Sub
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        Me.m_sPosX = Me.m_InstanceLinked.Position.X
        Me.m_sPosY = Me.m_InstanceLinked.Position.Y
        Me.m_sPosZ = Me.m_InstanceLinked.Position.Z
        Me.m_objViewPort = objViewPort
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        Me.m_pntOldX = MouseEventArgs.X
        Me.m_pntOldY = MouseEventArgs.Y
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        ' Only horizontal movement counts, and its sign is flipped. Vertical pointer motion is
        ' dropped by the zero.
        Dim pnt2 As New N3Dv1.Point2D(-(MouseEventArgs.X - Me.m_pntOldX), 0)
        ' The camera converts the screen offset into a move relative to the linked instance.
        Dim MovePnt As N3Dv1.Point3D = Me.m_objViewPort.Camera.ScreenPointToObjectSpace(Me.m_InstanceLinked, pnt2)
        ' The converted move is added to the drag-start position, not the current one.
        Me.m_InstanceLinked.Position = New N3Dv1.Point3D(MovePnt.X + Me.m_sPosX, MovePnt.Y + Me.m_sPosY, MovePnt.Z + Me.m_sPosZ)
    End Sub
    Protected Overrides Sub Refresh_InstanceLinked_Attributes()
    End Sub
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "TranslationX"
        Me.SetShapeNoConnection(New N3Dv1.N3DShape.Primitive.Cylinder(16))
        Dim ptf As N3Dv1.Point3D = Me.Rotation
        ' Lays the cylinder on its side.
        ptf.Z = 90
        Me.Rotation = ptf
        ' Stretches the second axis and thins the others to form a long, narrow bar.
        Me.Scale = New N3Dv1.Point3D(0.25F, 2.0F, 0.25F)
        ' Red bar, shown yellow while the pointer is over it.
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Red)
    End Sub
    Private Sub N3DTranslationX_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseEnter
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Yellow)
    End Sub
    Private Sub N3DTranslationX_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseLeave
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Red)
    End Sub
End Class
