' Lets a drag on a sphere handle turn the linked instance about its first two rotation components.
' When built with axes, it also owns three ring handles that each edit one component. StartAction
' and SetAction receive the element that was hit. They pass the call to the matching ring, act
' themselves when the sphere was hit, and ignore any other source. StartAction records the angles
' and pointer position that every later SetAction in the same drag measures from. The rings'
' onAction and BeforeDispose events are raised again as this object's own.
Imports N3Dv1.Point3D
Imports System.Math
Public Class N3DRotationXY
    Inherits N3DAction

    ''' <summary>
    ''' Rotation of the linked instance at drag start. SetAction rebuilds the rotation from these
    ''' values, not from the current rotation, so repeated mouse moves in one drag do not add up.
    ''' </summary>
    Dim m_sAngX As Single
    Dim m_sAngY As Single
    Dim m_sAngZ As Single
    ''' <summary>
    ''' Pointer position at drag start, taken from the mouse event.
    ''' </summary>
    Dim m_pntOldX As Integer
    Dim m_pntOldY As Integer
    ''' <summary>
    ''' When False, no rings are created, and every routing and linking step below skips them.
    ''' </summary>
    Dim m_Axes As Boolean

    Event BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean)
    Event onAction()

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses further down can listen to the rings.
    ''' </summary>
    Private WithEvents m_RotationX As N3DEditing.N3DRotationX
    Private WithEvents m_RotationY As N3DEditing.N3DRotationY
    Private WithEvents m_RotationZ As N3DEditing.N3DRotationZ

    Sub New()
        MyBase.New()
        m_Axes = True
        Initialize()
    End Sub
    Sub New(ByVal Axes As Boolean)
        MyBase.New()
        m_Axes = Axes
        Initialize()
    End Sub
    Private Sub Initialize()
        ' Each ring gets this object as Father. The rings exist only when axes were requested.
        If m_Axes Then
            m_RotationX = New N3DRotationX
            m_RotationY = New N3DRotationY
            m_RotationZ = New N3DRotationZ
            m_RotationX.Father = Me
            m_RotationY.Father = Me
            m_RotationZ.Father = Me
        End If
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The guard keeps the rings from being disposed twice if Dispose runs again.
        If Not Me.m_Disposed Then
            If disposing Then
                If Not Me.m_RotationX Is Nothing Then Me.m_RotationX.Dispose()
                If Not Me.m_RotationY Is Nothing Then Me.m_RotationY.Dispose()
                If Not Me.m_RotationZ Is Nothing Then Me.m_RotationZ.Dispose()
            End If
            ' The references are cleared even when disposing is False, which drops the rings
            ' without calling their Dispose.
            Me.m_RotationX = Nothing
            Me.m_RotationY = Nothing
            Me.m_RotationZ = Nothing
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Gathers onAction from the base and all three rings into one event, so a single listener on
    ''' this object hears every handle.
    ''' </summary>
    Private Sub Editors_onAction() Handles MyBase.onAction, m_RotationX.onAction, m_RotationY.onAction, m_RotationZ.onAction
        RaiseEvent onAction()
    End Sub
    ''' <summary>
    ''' bCancel is ByRef, so a cancel set by an outside handler flows back to whichever element
    ''' raised the event.
    ''' </summary>
    Private Sub Editors_BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_RotationX.BeforeDispose, m_RotationY.BeforeDispose, m_RotationZ.BeforeDispose
        RaiseEvent BeforeDispose(source, bCancel)
    End Sub
    Public Overrides Property InstanceLinked() As N3Dv1.N3DInstance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As N3Dv1.N3DInstance.BaseInstance)
            MyBase.InstanceLinked = Value
            ' Links the rings to the same instance, so every handle edits the same object.
            If Me.m_Axes Then
                Me.m_RotationX.InstanceLinked = Value
                Me.m_RotationY.InstanceLinked = Value
                Me.m_RotationZ.InstanceLinked = Value
            End If
        End Set
    End Property
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        ' The sphere's own drag logic runs only when Source is this object. A ring source is
        ' passed on to that ring, and any other source is ignored.
        If Me.m_Axes Then
            If Source.Equals(Me.m_RotationX) Then
                Me.m_RotationX.StartAction(EventArgs, objViewPort, Source)
                Exit Sub
            ElseIf Source.Equals(Me.m_RotationY) Then
                Me.m_RotationY.StartAction(EventArgs, objViewPort, Source)
                Exit Sub
            ElseIf Source.Equals(Me.m_RotationZ) Then
                Me.m_RotationZ.StartAction(EventArgs, objViewPort, Source)
                Exit Sub
            ElseIf Not Source.Equals(Me) Then
                Exit Sub
            End If
        End If
        Me.m_sAngX = Me.m_InstanceLinked.Rotation.X
        Me.m_sAngY = Me.m_InstanceLinked.Rotation.Y
        Me.m_sAngZ = Me.m_InstanceLinked.Rotation.Z
        ' Implicit narrowing conversion, so EventArgs must be a MouseEventArgs or the conversion
        ' throws.
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        Me.m_pntOldX = MouseEventArgs.X
        Me.m_pntOldY = MouseEventArgs.Y
    End Sub
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        If Me.m_Axes Then
            If Source.Equals(Me.m_RotationX) Then
                Me.m_RotationX.SetAction(EventArgs, Source)
                Exit Sub
            ElseIf Source.Equals(Me.m_RotationY) Then
                Me.m_RotationY.SetAction(EventArgs, Source)
                Exit Sub
            ElseIf Source.Equals(Me.m_RotationZ) Then
                Me.m_RotationZ.SetAction(EventArgs, Source)
                Exit Sub
            ElseIf Not Source.Equals(Me) Then
                Exit Sub
            End If
        End If
        Dim MouseEventArgs As System.Windows.Forms.MouseEventArgs = EventArgs
        Dim dx As Integer = MouseEventArgs.X - Me.m_pntOldX
        ' The sign is flipped so an upward drag counts as positive: Y moving from 100 to 70 gives
        ' dy = 30.
        Dim dy As Integer = -(MouseEventArgs.Y - Me.m_pntOldY)
        Dim fdx As Single
        Dim fdy As Single
        ' One pixel maps to one degree. Each delta is reduced by ModSingle2 against 360, and a
        ' negative result is moved up by 360.
        fdy = modCommons.ModSingle2(dy, 360)
        If fdy < 0 Then fdy = 360 + fdy
        fdx = modCommons.ModSingle2(dx, 360)
        If fdx < 0 Then fdx = 360 + fdx
        ' The vertical drag drives the first component and the horizontal drag drives the second.
        ' For example, a start angle of 40 with a 30-pixel upward drag passes 70 to ModSingle2.
        fdy = modCommons.ModSingle2(fdy + Me.m_sAngX, 360)
        fdx = modCommons.ModSingle2(fdx + Me.m_sAngY, 360)
        ' The third component stays at its drag-start value.
        Me.m_InstanceLinked.Rotation = New N3Dv1.Point3D(fdy, fdx, Me.m_sAngZ)
    End Sub
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "RotationXY"
        ' Black sphere, shown yellow while the pointer is over it.
        Me.SetShapeNoConnection(New N3Dv1.N3DShape.Primitive.Sphere(32))
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Black)
    End Sub
    Private Sub N3DRotationXY_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseEnter
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Yellow)
    End Sub
    Private Sub N3DRotationXY_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles MyBase.MouseLeave
        Me.Color = N3Dv1.N3DColor.ColorF.BuildByColor(System.Drawing.Color.Black)
    End Sub
End Class
