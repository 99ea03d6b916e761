' Ring handle that a drag uses to turn the linked instance about its second rotation component
' only. StartAction records the instance's rotation and the pointer position. Each SetAction then
' rebuilds the rotation from that record plus the pixel offset, read as degrees. A parent handle
' can call both methods directly.
Imports N3Dv1.Point3D
Imports System.Math
Public Class N3DRotationY
    Inherits N3DAction

    ''' <summary>
    ''' Rotation of the linked instance at drag start. SetAction works from these values, not the
    ''' live rotation.
    ''' </summary>
    Dim m_sAngX As Single
    Dim m_sAngY As Single
    Dim m_sAngZ As Single
    Dim m_pntOldX As Integer
    Dim m_pntOldY As Integer

    Public Sub New()
        MyBase.new()
    End Sub
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        Me.m_sAngX = Me.m_InstanceLinked.Rotation.X
        Me.m_sAngY = Me.m_InstanceLinked.Rotation.Y
        Me.m_sAngZ = Me.m_InstanceLinked.Rotation.Z
        ' EventArgs must be a MouseEventArgs, because the implicit conversion throws otherwise.
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        Me.m_pntOldX = MouseEventArgs.X
        Me.m_pntOldY = MouseEventArgs.Y
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        Dim dx As Integer = MouseEventArgs.X - Me.m_pntOldX
        ' Negated so that moving the pointer up gives a positive dy.
        Dim dy As Integer = -(MouseEventArgs.Y - Me.m_pntOldY)
        Dim fdx As Single
        Dim fdy As Single
        ' Each delta is brought within 360 by ModSingle2, and a negative remainder is moved up by
        ' 360.
        fdy = modCommons.ModSingle2(dy, 360)
        If fdy < 0 Then fdy = 360 + fdy
        fdx = modCommons.ModSingle2(dx, 360)
        If fdx < 0 Then fdx = 360 + fdx
        ' Both drag directions add to the second rotation component, so a drag 10 pixels right and
        ' 5 pixels up adds 15 degrees. The other two components stay at their drag-start values.
        fdy = modCommons.ModSingle2(fdy + fdx + Me.m_sAngY, 360)
        Me.m_InstanceLinked.Rotation = New N3Dv1.Point3D(Me.m_sAngX, fdy, Me.m_sAngZ)
    End Sub
    Protected Overrides Sub Refresh_InstanceLinked_Attributes()
    End Sub
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "RotationY"
        Me.m_strKey = Me.m_Name
        Me.SetShapeNoConnection(New N3Dv1.N3DShape.Primitive.Torus(32, 16, 3500, 200))
        ' Turns the torus 90 on its own third component to set the ring's orientation.
        Dim ptf As N3Dv1.Point3D = Me.Rotation
        ptf.Z = 90
        Me.Rotation = ptf
        ' Green ring, shown yellow while the pointer is over it.
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Green)
    End Sub
    Private Sub N3DRotationY_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseEnter
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Yellow)
    End Sub
    Private Sub N3DRotationY_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseLeave
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Green)
    End Sub
End Class
