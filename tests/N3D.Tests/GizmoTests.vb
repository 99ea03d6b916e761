Imports N3Dv1
Imports Xunit

''' <summary>
''' The gizmos of 003 on a scene, used the way 001 uses N3DRotationXY: linked to an instance, added
''' to the scene, then dragged from the viewer's mouse events.
''' </summary>
Public Class GizmoTests

    ''' <summary>
    ''' Builds a left-button, single-click press at the given viewport pixel with no wheel delta.
    ''' The tests use (80, 60), the centre of the default 160 x 120 viewport whose size RenderTests
    ''' asserts.
    ''' </summary>
    Private Shared Function Mouse(ByVal X As Integer, ByVal Y As Integer) As MouseEventArgs
        Return New MouseEventArgs(MouseButtons.Left, 1, X, Y, 0)
    End Function

    ''' <summary>
    ''' Links the gizmo to the instance, registers it with the scene, renders, and returns the gizmo
    ''' so callers can cast it to its concrete type. Each onAction it raises appends its Name to
    ''' colActions, so a list holding exactly one name shows one action per drag.
    ''' </summary>
    Private Shared Function Add(ByVal t As TestScene, ByVal objGizmo As N3DEditing.N3DAction, ByVal objLinked As N3DInstance.BaseInstance, ByVal colActions As List(Of String)) As N3DEditing.N3DAction
        objGizmo.InstanceLinked = objLinked
        t.Scene.Editors.Add(objGizmo, objGizmo.Name)
        AddHandler objGizmo.onAction, Sub() colActions.Add(objGizmo.Name)
        ' This render is what puts the gizmo into the picture; the first test compares the images
        ' taken before and after this call.
        t.Render()
        Return objGizmo
    End Function

    <Fact>
    Public Sub AShadedRenderDrawsTheGizmoOverThePicture()
        Dim t As New TestScene()
        t.Render()
        Dim arPlain() As Integer = TestScene.Pixels(t.ViewPort.Image)
        Add(t, New N3DEditing.N3DRotationXY, t.Cube, New List(Of String))
        Assert.NotEqual(arPlain, TestScene.Pixels(t.ViewPort.Image))
    End Sub

    <Fact>
    Public Sub DraggingTheRotationSphereTurnsTheLinkedObject()
        Dim t As New TestScene()
        Dim colActions As New List(Of String)
        Dim objGizmo = DirectCast(Add(t, New N3DEditing.N3DRotationXY, t.Cube, colActions), N3DEditing.N3DRotationXY)
        Dim pStart As Point3D = t.Cube.Rotation

        objGizmo.StartAction(Mouse(80, 60), t.Camera)
        objGizmo.RescaleToScreen(t.Camera)
        objGizmo.Action(Mouse(90, 40))

        ' The drag goes from (80, 60) to (90, 40). The Y move of -20 pixels is expected to turn X
        ' by +20, the X move of +10 to turn Y by +10, and Z stays as it was.
        Assert.Equal(New Point3D(pStart.X + 20, pStart.Y + 10, pStart.Z), t.Cube.Rotation)
        Assert.Equal({"RotationXY"}, colActions)
    End Sub

    <Fact>
    Public Sub DraggingTheTrackballTurnsTheLinkedObjectsQuaternion()
        Dim t As New TestScene()
        Dim colActions As New List(Of String)
        Dim objGizmo = Add(t, New N3DEditing.N3DQuaternion, t.Cube, colActions)
        ' The quaternion is compared through its ToString text, so a change counts only if it
        ' shows in that text.
        Dim strStart As String = t.Cube.QuaternionTransform.ToString

        objGizmo.StartAction(Mouse(80, 60), t.Camera)
        objGizmo.Action(Mouse(100, 60))

        Assert.NotEqual(strStart, t.Cube.QuaternionTransform.ToString)
        Assert.Equal({"Quaternion"}, colActions)
    End Sub

    <Fact>
    Public Sub DraggingTheTranslationSphereMovesTheLinkedObject()
        Dim t As New TestScene()
        Dim colActions As New List(Of String)
        Dim objGizmo = Add(t, New N3DEditing.N3DTranslationXY(False), t.Cube, colActions)
        Dim pStart As Point3D = t.Cube.Position

        objGizmo.StartAction(Mouse(80, 60), t.Camera)
        ' Dragging 20 pixels up (screen Y falls from 60 to 40) must raise the world Y and keep Z
        ' unchanged.
        objGizmo.Action(Mouse(80, 40))

        Assert.True(t.Cube.Position.Y > pStart.Y)
        Assert.Equal(pStart.Z, t.Cube.Position.Z)
        Assert.Equal({"TranslationXY"}, colActions)
    End Sub

    <Fact>
    Public Sub DraggingTheZoomSelectorChangesTheLinkedCamerasZoom()
        Dim t As New TestScene()
        Dim objWatched As New N3DInstance.Camera
        t.Scene.Cameras.Add(objWatched, "Watched")
        Dim colActions As New List(Of String)
        Dim objGizmo = Add(t, New N3DEditing.N3DZoom, objWatched, colActions)
        ' The watched camera is placed and turned only after the gizmo is linked, and the scene is
        ' rendered again before the drag starts.
        objWatched.Position = New Point3D(-6000, 0, -10000)
        objWatched.Rotation = New Point3D(0, 90, 0)
        t.Render()
        Dim sStart As Single = objWatched.Zoom
        Dim objSelector = objGizmo.Children(1)

        ' The zoom gizmo is driven through InitializeAction and the two-argument Action, each
        ' given the selector child it was pressed on, not through StartAction.
        objGizmo.InitializeAction(Mouse(80, 60), t.ViewPort, objSelector)
        objGizmo.Action(Mouse(60, 60), objSelector)

        Assert.NotEqual(sStart, objWatched.Zoom)
        Assert.Equal({"Zoom"}, colActions)

        ' Linked to an instance that is no camera, a press and drag on the selector are ignored.
        Dim t2 As New TestScene()
        Dim objCubeGizmo = Add(t2, New N3DEditing.N3DZoom, t2.Cube, New List(Of String))
        ' Record.Exception returns Nothing when the lambda completes, so this only asserts that
        ' neither call throws; the cube's state is not checked.
        Assert.Null(Record.Exception(Sub()
                                         objCubeGizmo.InitializeAction(Mouse(80, 60), t2.ViewPort, objCubeGizmo.Children(1))
                                         objCubeGizmo.Action(Mouse(60, 60), objCubeGizmo.Children(1))
                                     End Sub))
    End Sub

    <Fact>
    Public Sub AHandleLightsUpUnderTheMouseAndRingsReportToTheirSphere()
        Dim t As New TestScene()
        Dim colActions As New List(Of String)
        Dim objGizmo = DirectCast(Add(t, New N3DEditing.N3DRotationXY, t.Cube, colActions), N3DEditing.N3DRotationXY)
        Dim objControl As New MouseControl
        t.ViewPort.EventControl = objControl
        Dim objRing = DirectCast(objGizmo.Children(1), N3DEditing.N3DAction)
        objGizmo.RescaleToScreen(t.Camera)
        t.Render()

        Dim p As PointF2D = objGizmo.get_PerspectiveCenter()
        ' PerspectiveCenter is read after rescaling and rendering. Hovering it must turn the gizmo
        ' yellow, and moving to the corner (2, 2) must restore black.
        objControl.MoveTo(CInt(p.pX), CInt(p.pY))
        Assert.Equal(N3DColor.ColorF.BuildByColor(Color.Yellow), objGizmo.Color)
        objControl.MoveTo(2, 2)
        Assert.Equal(N3DColor.ColorF.BuildByColor(Color.Black), objGizmo.Color)

        Dim iSphereActions As Integer = 0
        ' This handler is added after the one from Add, so this counter sees only the ring drag
        ' below. That drag must surface as one onAction on the ring's parent sphere.
        AddHandler objGizmo.onAction, Sub() iSphereActions += 1
        objRing.InitializeAction(Mouse(80, 60), t.ViewPort, objRing)
        objRing.Action(Mouse(90, 60), objRing)
        Assert.Equal(1, iSphereActions)
        Dim bCancelled As Boolean = False
        ' bCancel is ByRef, so setting it vetoes the disposal. Disposing the ring must consult its
        ' sphere through BeforeDispose.
        AddHandler objGizmo.BeforeDispose, Sub(s As N3DDispose, ByRef bCancel As Boolean)
                                               bCancelled = True
                                               bCancel = True
                                           End Sub
        objRing.Dispose()
        Assert.True(bCancelled)
    End Sub

End Class
