' Provides mouse-driven 3D editing handles that move a linked instance or change a camera's zoom.
' N3DTranslationXY is a sphere handle that drags its instance in the screen plane and, by default,
' owns an X and a Y axis handle; N3DZoom owns an N3DZoomSelector cube and draws a ZoomShape
' pyramid. Each parent checks which element was hit, hands StartAction and SetAction to the
' matching child, and re-raises the children's onAction and BeforeDispose events as its own.
' StartAction must run before SetAction, because it stores the viewport, the mouse point and the
' starting position that SetAction reads. Dragging the selector cube along Z sets the camera's
' Zoom, and the pyramid's far rectangle is then rebuilt at the cube's depth.
Option Explicit On

Imports System.Math
Imports System.Drawing
Imports N3Dv1


Public Class N3DTranslationXY
Inherits N3DAction

    ''' <summary>
    ''' Stored by StartAction and read by SetAction to convert mouse deltas, so a drag must start on
    ''' this handle before it can be moved.
    ''' </summary>
    Private m_objViewPort As N3Dv1.ViewPort
    ''' <summary>
    ''' Instance position at drag start. SetAction adds each offset to this snapshot, not to the
    ''' current position, so repeated moves in one drag do not add up.
    ''' </summary>
    Private m_sPosX As Single
    Private m_sPosY As Single
    Private m_sPosZ As Single
    ''' <summary>
    ''' Mouse coordinates at drag start; every later delta is measured from here, not from the
    ''' previous mouse event.
    ''' </summary>
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    Public Sub New()
        MyBase.new()
        Initialize(True)
    End Sub

    ''' <summary>
    ''' With v_Axes False only the sphere exists and m_TranslationX and m_TranslationY stay Nothing,
    ''' which is why Dispose and the InstanceLinked setter check them for Nothing.
    ''' </summary>
    Public Sub New(ByVal v_Axes As Boolean)
        MyBase.new()
        Initialize(v_Axes)
    End Sub

    ''' <summary>
    ''' The child axis handles are created and given this handle as Father only when v_Axes is True.
    ''' </summary>
    Private Sub Initialize(ByVal v_Axes As Boolean)
        If v_Axes Then
            m_TranslationX = New N3DTranslationX
            m_TranslationY = New N3DTranslationY

            m_TranslationX.Father = Me
            m_TranslationY.Father = Me
        End If
    End Sub

#Region " IDisposable Support "

    ''' <summary>
    ''' Children are disposed only on an explicit dispose, but their references are cleared on both
    ''' paths. The m_Disposed guard stops a second call from disposing them again, while the base
    ''' Dispose still runs on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                If Not Me.m_TranslationX Is Nothing Then Me.m_TranslationX.Dispose()
                If Not Me.m_TranslationY Is Nothing Then Me.m_TranslationY.Dispose()
            End If
            Me.m_TranslationX = Nothing
            Me.m_TranslationY = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Declared WithEvents so the Editors_ handlers below can forward the children's events.
    ''' </summary>
    Private WithEvents m_TranslationX As N3DTranslationX
    Private WithEvents m_TranslationY As N3DTranslationY

    Public Event BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean)
    Public Event onAction()

    ''' <summary>
    ''' One handler serves the base class and both children, so a subscriber to this onAction sees a
    ''' drag on any of the three handles.
    ''' </summary>
    Private Sub Editors_onAction() Handles MyBase.onAction, m_TranslationX.onAction, m_TranslationY.onAction
        RaiseEvent onAction()
    End Sub
    ''' <summary>
    ''' bCancel is passed on ByRef, so a subscriber that sets it changes the value seen by the child
    ''' or base that raised the event.
    ''' </summary>
    Private Sub Editors_BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_TranslationX.BeforeDispose, m_TranslationY.BeforeDispose
        RaiseEvent BeforeDispose(source, bCancel)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The setter pushes the same instance to both children, so all three handles edit one object.
    ''' </summary>
    Public Overrides Property InstanceLinked() As N3Dv1.N3DInstance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As N3Dv1.N3DInstance.BaseInstance)
            MyBase.InstanceLinked = Value
            If Not Me.m_TranslationX Is Nothing Then Me.m_TranslationX.InstanceLinked = Value
            If Not Me.m_TranslationY Is Nothing Then Me.m_TranslationY.InstanceLinked = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Places the handle at the instance's absolute position with a single transform entry, turned
    ''' 90 degrees on X and Y. The uniform Scale is the largest component of the hierarchy scale
    ''' applied to (1,1,1). For example, (2,3,1) fails X&gt;Y, passes Y&gt;Z and gives 3; (3,1,3)
    ''' passes X&gt;Y, fails X&gt;Z and gives 3.
    ''' </summary>
    Protected Overrides Sub Refresh_InstanceLinked_Attributes()
        ' With no linked instance there is no position to follow.
        If m_InstanceLinked Is Nothing Then Exit Sub
        Dim aTrasformList(0) As TrasformList
        aTrasformList(aTrasformList.Length - 1) = TrasformList.Default

        With aTrasformList(aTrasformList.Length - 1)
            Dim PosScreen As Point3D
            PosScreen = m_InstanceLinked.Get_AbsolutePosition
            .PosX = PosScreen.X
            .PosY = PosScreen.Y
            .PosZ = PosScreen.Z
            .AngX = 90
            .AngY = 90
            .AngZ = 0

            .ScaleX = 1
            .ScaleY = 1
            .ScaleZ = 1

            Dim ScaleVector As Point3D
            With m_InstanceLinked.HierarchyTransform.Scale
                ScaleVector = .VertexMultiply(New Point3D(1, 1, 1))
            End With
            If (ScaleVector.X > ScaleVector.Y) Then
                If ScaleVector.X > ScaleVector.Z Then
                    .Scale = ScaleVector.X
                Else
                    .Scale = ScaleVector.Z
                End If
            Else
                If ScaleVector.Y > ScaleVector.Z Then
                    .Scale = ScaleVector.Y
                Else
                    .Scale = ScaleVector.Z
                End If
            End If
            ' With the angles set above, AngX and AngY are 90, so UseRotation is True. The
            ' expression keeps it correct if those angles change.
            .UseRotation = Not (.AngX = 0 And .AngY = 0 And .AngZ = 0)
        End With

        Refresh_Trasform(aTrasformList)
    End Sub

    ''' <summary>
    ''' A hit on a child axis is handed to that child. Any other source except this sphere is
    ''' ignored, so only a hit on the sphere itself records a drag start.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        If Source.Equals(m_TranslationX) Then
            m_TranslationX.StartAction(EventArgs, objViewPort, Source)
            Exit Sub
        End If

        If Source.Equals(m_TranslationY) Then
            m_TranslationY.StartAction(EventArgs, objViewPort, Source)
            Exit Sub
        End If

        If Not Source.Equals(Me) Then
            Exit Sub
        End If

        ' Records the local position, which SetAction uses as its base.
        m_sPosX = m_InstanceLinked.Position.X
        m_sPosY = m_InstanceLinked.Position.Y
        m_sPosZ = m_InstanceLinked.Position.Z

        m_objViewPort = objViewPort
        ' The CType succeeds only when EventArgs is a MouseEventArgs.
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            m_pntOldX = .X
            m_pntOldY = .Y
        End With
    End Sub

    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        If Source.Equals(m_TranslationX) Then
            m_TranslationX.SetAction(EventArgs, Source)
            Exit Sub
        End If

        If Source.Equals(m_TranslationY) Then
            m_TranslationY.SetAction(EventArgs, Source)
            Exit Sub
        End If

        If Not Source.Equals(Me) Then
            Exit Sub
        End If

        Dim pntScreen As Point2D
        Dim pntObject As Point3D

        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            ' Both deltas are negated before conversion. For example, a mouse moving from (100,50)
            ' to (110,40) gives (-10,10), which the camera turns into an offset in the instance's
            ' object space.
            pntScreen = New Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
            pntObject = m_objViewPort.Camera.ScreenPointToObjectSpace(Me.m_InstanceLinked, pntScreen)
        End With
        ' The new position is the snapshot plus the offset, so the result depends only on the
        ' total mouse travel since StartAction.
        Me.m_InstanceLinked.Position = New Point3D(pntObject.X + m_sPosX, pntObject.Y + m_sPosY, pntObject.Z + m_sPosZ)
    End Sub

    ''' <summary>
    ''' The sphere stays black until hovered; the MouseEnter and MouseLeave handlers below switch
    ''' between yellow and this black.
    ''' </summary>
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "TranslationXY"
        Me.SetShapeNoConnection(New N3DShape.Primitive.Sphere(32))
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Black)
    End Sub

    Private Sub N3DTranslationXY_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseEnter
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Yellow)
    End Sub

    Private Sub N3DTranslationXY_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseLeave
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Black)
    End Sub

End Class

''' <summary>
''' Axis handle that moves the linked instance from vertical mouse motion only, and keeps no
''' transform list of its own.
''' </summary>
Public Class N3DTranslationY
Inherits N3DAction

    ''' <summary>
    ''' Same role as m_objViewPort in the other classes: it is stored on drag start and read by
    ''' SetAction.
    ''' </summary>
    Private n_objViewPort As N3Dv1.ViewPort
    Private m_sPosX As Single
    Private m_sPosY As Single
    Private m_sPosZ As Single
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    ''' <summary>
    ''' There is no Source check, because N3DTranslationXY already routed the call here.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        m_sPosX = m_InstanceLinked.Position.X
        m_sPosY = m_InstanceLinked.Position.Y
        m_sPosZ = m_InstanceLinked.Position.Z
        n_objViewPort = objViewPort
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            m_pntOldX = .X
            m_pntOldY = .Y
        End With
    End Sub

    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        Dim pntScreen As Point2D
        Dim pntObject As Point3D

        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            ' The X delta is forced to 0, so horizontal mouse motion is ignored. For example, a
            ' move from (100,50) to (130,40) gives (0,10).
            pntScreen = New Point2D(0, -(.Y - m_pntOldY))
            pntObject = n_objViewPort.Camera.ScreenPointToObjectSpace(Me.m_InstanceLinked, pntScreen)
        End With
        Me.m_InstanceLinked.Position = New Point3D(pntObject.X + m_sPosX, pntObject.Y + m_sPosY, pntObject.Z + m_sPosZ)
    End Sub

    ''' <summary>
    ''' Has no transform list to rebuild from the linked instance.
    ''' </summary>
    Protected Overrides Sub Refresh_InstanceLinked_Attributes()
        ' N.A.
    End Sub

    ''' <summary>
    ''' A cylinder turned 90 degrees about Y and stretched to (0.25,2,0.25) to form a thin green
    ''' bar.
    ''' </summary>
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "TranslationY"
        Me.SetShapeNoConnection(New N3DShape.Primitive.Cylinder(16))

        ' The rotation is read first so that only Y is set and the other angles keep their values.
        Dim pntRotation As Point3D = Me.Rotation
        pntRotation.Y = 90
        Me.Rotation = pntRotation

        Me.Scale = New Point3D(0.25, 2, 0.25)
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Green)
    End Sub

    ''' <summary>
    ''' Despite the X in the handler names, these react to this Y handle's own hover, switching
    ''' between yellow and the green set in CreateMesh.
    ''' </summary>
    Private Sub N3DTranslationX_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseEnter
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Yellow)
    End Sub

    Private Sub N3DTranslationX_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseLeave
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Green)
    End Sub

End Class


''' <summary>
''' Zoom gizmo: a pyramid shape with a child selector cube whose depth sets the linked camera's
''' Zoom.
''' </summary>
Public Class N3DZoom
Inherits N3DAction

    ''' <summary>
    ''' Set at every StartAction, before dispatch, so SetAction can pass the screen size to
    ''' RefreshZoomControl.
    ''' </summary>
    Private m_objViewPort As N3Dv1.ViewPort
    Private m_sZoom As Single
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer

    Public Sub New()
        MyBase.new()
        Initialize()
    End Sub

    ''' <summary>
    ''' The selector is always created here, which is why the InstanceLinked setter and the Dispose
    ''' path can use it without a Nothing check.
    ''' </summary>
    Private Sub Initialize()
        Me.m_ZoomSelector = New N3DZoomSelector
        Me.m_ZoomSelector.Father = Me
    End Sub


#Region " IDisposable Support "

    ''' <summary>
    ''' Same pattern as N3DTranslationXY: the child is disposed only on an explicit dispose, its
    ''' reference is cleared on both paths, and m_Disposed is set after the base call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                If Not Me.m_ZoomSelector Is Nothing Then Me.m_ZoomSelector.Dispose()
            End If
            Me.m_ZoomSelector = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region

#Region "Events"
    Private WithEvents m_ZoomSelector As N3DZoomSelector

    Public Event BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean)
    Public Event onAction()

    ''' <summary>
    ''' Re-raises the base and selector onAction so subscribers see both through one event.
    ''' </summary>
    Private Sub Editors_onAction() Handles MyBase.onAction, m_ZoomSelector.onAction
        RaiseEvent onAction()
    End Sub
    Private Sub Editors_BeforeDispose(ByVal source As N3Dv1.N3DDispose, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose, m_ZoomSelector.BeforeDispose
        RaiseEvent BeforeDispose(source, bCancel)
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The selector receives the same instance, and its setter then moves the cube to that camera's
    ''' current zoom.
    ''' </summary>
    Public Overrides Property InstanceLinked() As N3Dv1.N3DInstance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As N3Dv1.N3DInstance.BaseInstance)
            MyBase.InstanceLinked = Value
            Me.m_ZoomSelector.InstanceLinked = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Only a hit on the selector has any effect. After the selector starts, the pyramid is fitted
    ''' to the cube's depth, but only when the linked instance is a camera.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        m_objViewPort = objViewPort
        If Source.Equals(m_ZoomSelector) Then
            Me.m_ZoomSelector.StartAction(EventArgs, objViewPort, Source)
            ' Se Non posso gestire lo zoom
            If Not TypeOf Me.m_InstanceLinked Is N3Dv1.N3DInstance.BaseCamera Then Exit Sub
            ' m_Shape is cast to ZoomShape, which CreateMesh installed.
            CType(MyBase.m_Shape, ZoomShape).RefreshZoomControl(Me.m_ZoomSelector.Position.Z, m_objViewPort.ScreenSize, Me.m_InstanceLinked)
            Exit Sub
        End If

        ' A hit on the pyramid itself starts nothing.
        If Not Source.Equals(Me) Then
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The selector first moves and updates the camera's Zoom. The pyramid is then rebuilt at the
    ''' cube's new Z, so its far rectangle follows the cube during the drag.
    ''' </summary>
    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        If Source.Equals(m_ZoomSelector) Then
            Me.m_ZoomSelector.SetAction(EventArgs, Source)
            If Not TypeOf Me.m_InstanceLinked Is N3Dv1.N3DInstance.BaseCamera Then Exit Sub
            CType(MyBase.m_Shape, ZoomShape).RefreshZoomControl(Me.m_ZoomSelector.Position.Z, m_objViewPort.ScreenSize, Me.m_InstanceLinked)

            Exit Sub
        End If

        If Not Source.Equals(Me) Then
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Selection and mouse events are turned off for the pyramid, leaving the selector cube as the
    ''' grab point.
    ''' </summary>
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "Zoom"
        Me.SetShapeNoConnection(New ZoomShape)
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Blue)

        Me.CanSelect = False
        Me.CanFireEventsMouse = False
    End Sub

End Class

''' <summary>
''' A pyramid path with its apex at the origin and a rectangular base whose four corners can be
''' moved to match the screen corners at a chosen depth.
''' </summary>
Public Class ZoomShape
Inherits N3Dv1.N3DShape.Path

    Private Const cstStartDimension As Integer = 2000
    Private Const cstResPrimitives As Integer = 100

    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub

    '*** Inizializza gli oggetti e le variabili della classe ZoomShape
    Private Sub Initialize()

        ' CameraCompute adds the five vertices and four paths. The scan-line shape and the
        ' hit-test shape are then the same sphere object.
        Try

            CameraCompute()

            ' Inizializzo la Shape dello sfondo
            Me.ShapeScanLine = New N3DShape.Primitive.Sphere(32)
            Me.ShapeHitTest = Me.ShapeScanLine

        Catch e As Exception
            ' Any failure is rethrown wrapped in N3DException.Exception, with the original
            ' exception passed to its constructor.
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub
    '*** Inizializza gli oggetti e le variabili della classe ZoomShape


    '*** Public Clear()
    Public Overrides Sub Clear()
        ' The base state is cleared first, then Initialize rebuilds the pyramid as the constructor
        ' did.
        Try
            ' 1) Chiamo la Clear del padre
            MyBase.Clear()

            ' 2) Re-Inizializzo la classe come fatto nel costruttore
            Initialize()

        Catch e As Exception
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub
    '*** Public Clear()

    '*** RefreshZoomControl(ByVal ZoomPosZ As Single)
    Public Sub RefreshZoomControl(ByVal ZoomPosZ As Single, _
                                  ByVal ScreenSize As N3Dv1.Point2D, _
                                  ByRef objCamera As N3Dv1.N3DInstance.BaseCamera)
        ' Vertices 1 to 4 follow the same corner order as CameraCompute, and apex 0 is left
        ' unchanged. For an 800x600 screen the corners are (-400,-300), (400,-300), (400,300) and
        ' (-400,300), projected to depth ZoomPosZ. CInt rounds halves to even, so 801/2 gives 400.
        Me.m_N3DVertices(1) = objCamera.ScreenTo3D(New N3Dv1.Point2D(CInt(-ScreenSize.X / 2), CInt(-ScreenSize.Y / 2)), ZoomPosZ)

        Me.m_N3DVertices(2) = objCamera.ScreenTo3D(New N3Dv1.Point2D(CInt(ScreenSize.X / 2), CInt(-ScreenSize.Y / 2)), ZoomPosZ)

        Me.m_N3DVertices(3) = objCamera.ScreenTo3D(New N3Dv1.Point2D(CInt(ScreenSize.X / 2), CInt(ScreenSize.Y / 2)), ZoomPosZ)

        Me.m_N3DVertices(4) = objCamera.ScreenTo3D(New N3Dv1.Point2D(CInt(-ScreenSize.X / 2), CInt(ScreenSize.Y / 2)), ZoomPosZ)

    End Sub
    '*** RefreshZoomControl(ByVal ZoomPosZ As Single)

    '*** CameraCompute()
    Private Sub CameraCompute()
        ' The local cstStartDimension hides the class constant, and both are 2000. The base is a
        ' square 2000 wide and 2000 high at z=-2000.
        Dim Sub_dimension As Single = 1000
        Dim Zoom_Height As Single = 1000
        Dim cstStartDimension As Single = 2000

        ' Vertex 0 is the apex; vertices 1 to 4 run bottom-left, bottom-right, top-right,
        ' top-left.
        Add_PathVertex(0, 0, 0)
        Add_PathVertex(-Sub_dimension, -Zoom_Height, -cstStartDimension)
        Add_PathVertex(Sub_dimension, -Zoom_Height, -cstStartDimension)
        Add_PathVertex(Sub_dimension, Zoom_Height, -cstStartDimension)
        Add_PathVertex(-Sub_dimension, Zoom_Height, -cstStartDimension)

        ' Each path joins the apex to two adjacent corners, and {0,4,1} closes the loop. This
        ' gives four side faces and no base face.
        Add_Path(RGB(30, 90, 180), New Integer() {0, 1, 2})
        Add_Path(RGB(30, 90, 180), New Integer() {0, 2, 3})
        Add_Path(RGB(30, 90, 180), New Integer() {0, 3, 4})
        Add_Path(RGB(30, 90, 180), New Integer() {0, 4, 1})
    End Sub
    '*** CameraCompute()

    '*** FinishCompute() 
    Public Overrides Sub FinishCompute()
        ' Adds nothing to the base computation; the base-class call is kept.
        MyBase.FinishCompute()
    End Sub
    '*** FinishCompute() 


    '*** Gouraud
    Public Overrides Sub Gouraud(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, _
                                 ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, _
                                 ByRef objViewPort As N3Dv1.ViewPort, _
                                 ByRef colLights() As N3Dv1.N3DInstance.Light)
    End Sub
    '*** Gouraud


    '*** Phong
    Public Overrides Sub Phong(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, _
                               ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, _
                               ByRef objViewPort As N3Dv1.ViewPort, _
                               ByRef colLights() As N3Dv1.N3DInstance.Light)
    End Sub
    '*** Phong


    '*** HitTest
    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, _
                                              ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, _
                                              ByRef objCamera As N3Dv1.N3DInstance.BaseCamera) As Single
        ' Hit testing is left entirely to the base Path implementation.
        Return MyBase.HitTest(X, Y, objInstance, objCamera)
    End Function
    '*** HitTest

    '*** WireFrame(Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)
    Public Overrides Sub WireFrame(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, _
                                   ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, _
                                   ByRef objViewPort As N3Dv1.ViewPort, _
                                   Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)
        ' Wireframe drawing is left to the base Path implementation, while the Gouraud and Phong
        ' overrides above draw nothing.
        MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
    End Sub
    '*** WireFrame(Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)

    '*** Get_ShapeIntersectRay
    Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal v_RTRay As N3Dv1.Ray, ByVal RTParameters As N3Dv1.Scene.RT_Parameters) As N3Dv1.IntersectionPoint
        ' Always reports an intersection at RT_MaxLenght, so ray tracing never finds this shape
        ' nearer than the maximum length.
        Get_ShapeIntersectRay = New N3Dv1.IntersectionPoint
        Get_ShapeIntersectRay.Distance = N3Dv1.Scene.RT_MaxLenght
        Exit Function
    End Function
    '*** Get_ShapeIntersectRay

    '*** Get_ShapePrecalcInstance --> Precalcola una parte delle valutazione per una specifica istanza
    Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As N3Dv1.N3DInstance.BaseInstance) As N3Dv1.N3DShape.N3DPrecalc.BasePrecalc
        ' No per-instance precalculation is kept for this shape.
        Return Nothing
    End Function
    '*** Get_ShapePrecalcInstance

End Class

''' <summary>
''' Cube handle whose Z position and the linked camera's Zoom are kept in step through one linear
''' mapping.
''' </summary>
Public Class N3DZoomSelector
Inherits N3DAction

    Private m_objViewPort As N3Dv1.ViewPort
    Private m_sZoom As Single
    Private m_sPosX As Single
    Private m_sPosY As Single
    Private m_sPosZ As Single
    Private m_pntOldX As Integer
    Private m_pntOldY As Integer
    ''' <summary>
    ''' With these values, Z = -((180 - Zoom) * 20 + 1200). For example, Zoom 90 gives Z = -3000,
    ''' and Zoom 180 gives Z = -1200.
    ''' </summary>
    Private m_cstMinDistance As Single      ' Min delta rispetto al baricentro dell'anima centrale 
    Private m_cstZoomDistanceFactor As Single

    '*** New Istanzia la classe e Inizializza le variabili
    Public Sub New()
        MyBase.new()
        m_cstMinDistance = 1200
        m_cstZoomDistanceFactor = 20
    End Sub
    '*** New

#Region "Properties"
    ''' <summary>
    ''' Linking a camera immediately moves the cube to the depth matching its current Zoom.
    ''' </summary>
    Public Overrides Property InstanceLinked() As N3Dv1.N3DInstance.BaseInstance
        Get
            Return MyBase.InstanceLinked
        End Get
        Set(ByVal Value As N3Dv1.N3DInstance.BaseInstance)
            MyBase.InstanceLinked = Value
            Me.SetZPositionByZoom()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The cube is resynced before its position is captured, so the drag starts from the depth of
    ''' the camera's current Zoom.
    ''' </summary>
    Friend Overrides Sub StartAction(ByVal EventArgs As System.EventArgs, ByVal objViewPort As N3Dv1.ViewPort, ByVal Source As N3Dv1.N3DElement.BaseElement)
        m_objViewPort = objViewPort
        SetZPositionByZoom()

        ' Se Non posso gestire lo zoom
        If Not TypeOf Me.m_InstanceLinked Is N3Dv1.N3DInstance.BaseCamera Then Exit Sub

        m_sZoom = CType(Me.m_InstanceLinked, N3Dv1.N3DInstance.BaseCamera).Zoom
        m_sPosX = Me.Position.X
        m_sPosY = Me.Position.Y
        m_sPosZ = Me.Position.Z

        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            m_pntOldX = .X
            m_pntOldY = .Y
        End With
    End Sub

    Friend Overrides Sub SetAction(ByVal EventArgs As System.EventArgs, ByVal Source As N3Dv1.N3DElement.BaseElement)
        ' Se Non posso gestire lo zoom
        If Not TypeOf Me.m_InstanceLinked Is N3Dv1.N3DInstance.BaseCamera Then Exit Sub

        Dim pntScreen As N3Dv1.Point2D
        Dim pntObject As N3Dv1.Point3D

        ' Calcolo il delta posizione nella viewport della nuova posizione 
        ' rispetto a quella di partenza
        With CType(EventArgs, System.Windows.Forms.MouseEventArgs)
            ' Negated mouse delta, converted in this cube's own object space rather than the
            ' camera's linked instance.
            pntScreen = New N3Dv1.Point2D(-(.X - m_pntOldX), -(.Y - m_pntOldY))
            pntObject = m_objViewPort.Camera.ScreenPointToObjectSpace(Me, pntScreen)
        End With

        ' Aggiungo il Delta Y trovato come delta rispetto alla 
        ' posizione iniziale dell'oggetto
        Dim pntPosition As N3Dv1.Point3D = Me.Position
        ' Salvo
        pntPosition.Z = pntObject.Z + m_sPosZ
        Me.Position = pntPosition

        ' Cambio lo zoom della vista
        CType(Me.m_InstanceLinked, N3Dv1.N3DInstance.BaseCamera).Zoom = -((-Me.Position.Z - m_cstMinDistance) / m_cstZoomDistanceFactor - 180)

        ' Sincronizzo la posizione dello Zoom
        ' Questo serve a impedire che il comando principale possa andare contro le regole o i limiti massimi di rotazione
        Me.SetZPositionByZoom()

    End Sub

    ''' <summary>
    ''' Without a camera link, the position is left unchanged.
    ''' </summary>
    Private Sub SetZPositionByZoom()
        If Not TypeOf Me.m_InstanceLinked Is N3Dv1.N3DInstance.BaseCamera Then Exit Sub
        Dim pntPosition As N3Dv1.Point3D = Me.Position
        pntPosition.Z = -((180 - CType(Me.m_InstanceLinked, N3Dv1.N3DInstance.BaseCamera).Zoom) * m_cstZoomDistanceFactor + m_cstMinDistance)
        Me.Position = pntPosition
    End Sub

    Protected Overrides Sub Refresh_InstanceLinked_Attributes()
        ' N.A.
    End Sub

    ''' <summary>
    ''' A small blue cube, scaled to 0.1, that turns red while hovered.
    ''' </summary>
    Protected Overrides Sub CreateMesh()
        MyBase.m_Name = "ZoomSelector"
        Me.SetShapeNoConnection(New N3DShape.Primitive.Cube)
        Me.Scale = New Point3D(0.1, 0.1, 0.1)
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Blue)
    End Sub

    ''' <summary>
    ''' These handlers are for this selector's own hover, switching between red and the blue set in
    ''' CreateMesh.
    ''' </summary>
    Private Sub N3DTranslationXY_MouseEnter(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseEnter
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Red)
    End Sub

    Private Sub N3DTranslationXY_MouseLeave(ByVal sender As Object, ByVal e As N3Dv1.ViewPort.ViewportEventArgs) Handles Me.MouseLeave
        Me.Color = N3DColor.ColorF.BuildByColor(Drawing.Color.Blue)
    End Sub

End Class
