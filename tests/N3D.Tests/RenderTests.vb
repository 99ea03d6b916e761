Imports N3Dv1
Imports Xunit

''' <summary>
''' The scanline tests use the default 160 x 120 TestScene, with the cube at the centre (80, 60) and
''' a white background at the corners.
''' </summary>
Public Class RenderTests

    ''' <summary>
    ''' Built with FromArgb so that it compares equal to the unnamed colours GetPixel returns;
    ''' Color.White would not.
    ''' </summary>
    Private Shared ReadOnly White As Color = Color.FromArgb(255, 255, 255)

    ''' <summary>
    ''' Counts the pixels whose ARGB differs from pure white, accumulating into the implicit
    ''' function variable. The DirectCast assumes the viewport image is a Bitmap.
    ''' </summary>
    Private Shared Function NonWhitePixels(ByVal objImage As Image) As Integer
        Dim objBitmap = DirectCast(objImage, Bitmap)
        For X As Integer = 0 To objBitmap.Width - 1
            For Y As Integer = 0 To objBitmap.Height - 1
                If objBitmap.GetPixel(X, Y).ToArgb <> White.ToArgb Then NonWhitePixels += 1
            Next
        Next
    End Function

    ''' <summary>
    ''' Counts unique ARGB values through a HashSet. The antialiasing tests expect blended edge
    ''' shades to raise this count.
    ''' </summary>
    Private Shared Function DistinctColours(ByVal objImage As Image) As Integer
        Dim objBitmap = DirectCast(objImage, Bitmap)
        Dim colColours As New HashSet(Of Integer)
        For X As Integer = 0 To objBitmap.Width - 1
            For Y As Integer = 0 To objBitmap.Height - 1
                colColours.Add(objBitmap.GetPixel(X, Y).ToArgb)
            Next
        Next
        Return colColours.Count
    End Function

    <Fact>
    Public Sub ScanlineDrawsTheLitCubeAtTheCentreAndBackgroundAtTheCorner()
        Dim t As New TestScene()
        t.Render()
        Assert.NotEqual(White, t.CentrePixel)
        Assert.Equal(White, t.Pixel(2, 2))
    End Sub

    <Fact>
    Public Sub SwitchingTheLightOffDarkensTheCube()
        Dim t As New TestScene()
        t.Render(ViewPort.RenderScanLineType.Phong)
        ' Both renders use Phong, and hiding the light must darken the centre pixel.
        Dim iLit As Integer = TestScene.Brightness(t.CentrePixel)
        t.Light.Visible = False
        t.Render(ViewPort.RenderScanLineType.Phong)
        Assert.True(TestScene.Brightness(t.CentrePixel) < iLit)
    End Sub

    <Fact>
    Public Sub WireframeDrawsLinesAndLeavesTheFacesEmpty()
        Dim t As New TestScene()
        t.Render()
        Dim iFilled As Integer = NonWhitePixels(t.ViewPort.Image)
        t.ViewPort.RenderWireframe(t.Scene, Color.White, False)
        Dim iLines As Integer = NonWhitePixels(t.ViewPort.Image)
        ' Wireframe edges must cover at least one pixel and at most a third of the pixels the
        ' filled cube covered. For example, 3000 filled pixels allow up to 1000 line pixels.
        Assert.InRange(iLines, 1, iFilled \ 3)
    End Sub

    <Fact>
    Public Sub WireframeDrawsShapesBuiltOnPath()
        Dim t As New TestScene()
        t.Cube.Visible = False
        ' SpherePerfect's shape is a Path, so this checks that the wireframe also draws path-based
        ' shapes. The cube is hidden, so only the sphere can leave non-white pixels.
        Dim objSphere = New Primitive().SpherePerfect()
        t.Scene.Objects.Add(objSphere)
        objSphere.Position = New Point3D(0, 0, -10000)
        t.ViewPort.RenderWireframe(t.Scene, Color.White, False)
        Assert.True(NonWhitePixels(t.ViewPort.Image) > 0)
    End Sub

    <Fact>
    Public Sub ZBufferViewShowsTheNearerCubeDarker()
        Dim t As New TestScene()
        t.Cube.Rotation = New Point3D(0, 0, 0)
        Dim objFar = New Primitive().Cube()
        t.Scene.Objects.Add(objFar)
        objFar.Position = New Point3D(15000, 0, -30000)
        ' The first render only supplies the far cube's screen centre. The z-buffer view is then
        ' checked with antialiasing off and then on.
        t.ViewPort.GetBuffer = False
        t.Render()
        Dim pFar As PointF2D = objFar.get_PerspectiveCenter()
        For Each bAntiAliasing In {False, True}
            t.ViewPort.AntiAliasing = bAntiAliasing
            t.Render()
            t.ViewPort.Get_ZBuffer()
            ' In the z-buffer picture, the nearer cube at the centre must be darker than the far
            ' cube at its projected centre.
            Assert.True(TestScene.Brightness(t.CentrePixel) < TestScene.Brightness(t.Pixel(CInt(pFar.pX), CInt(pFar.pY))))
        Next
    End Sub

    <Fact>
    Public Sub AntiAliasingSoftensTheEdgesAtTheSameSize()
        Dim t As New TestScene()
        t.Render()
        Dim iHard As Integer = DistinctColours(t.ViewPort.Image)
        t.ViewPort.AntiAliasing = True
        t.Render()
        ' Antialiasing must keep the output at 160 x 120 while it adds shades.
        Assert.Equal(New Size(160, 120), t.ViewPort.Image.Size)
        Assert.NotEqual(White, t.CentrePixel)
        Assert.True(DistinctColours(t.ViewPort.Image) > iHard)
    End Sub

    <Fact>
    Public Sub ABufferAddsShiftedPassesIntoTheImage()
        Dim t As New TestScene()
        t.Render(ViewPort.RenderScanLineType.Phong)
        Dim iHard As Integer = DistinctColours(t.ViewPort.Image)
        t.ViewPort.ABufferAA = True
        t.Render(ViewPort.RenderScanLineType.Phong)
        Assert.NotEqual(White, t.CentrePixel)
        ' With ABufferAA the background corner must stay pure white and the cube must still be
        ' drawn, while the shifted passes add colours.
        Assert.Equal(White, t.Pixel(2, 2))
        Assert.True(DistinctColours(t.ViewPort.Image) > iHard)
    End Sub

    <Fact>
    Public Sub ALightThatCastsShadowsDarkensTheFloorBehindTheCube()
        Dim t As New TestScene()
        t.Cube.Rotation = New Point3D(0, 0, 0)
        Dim objFloor = New Primitive().Cube()
        t.Scene.Objects.Add(objFloor)
        objFloor.Position = New Point3D(0, 0, -16000)
        objFloor.Scale = New Point3D(6, 6, 0.1)
        ' The light sits to the side with a 60 degree cone. Pixel (20, 60) lies on the floor left
        ' of the cube, and with shadows on it must fall below half its lit brightness.
        t.Light.Position = New Point3D(-6000, 0, -2000)
        t.Light.SpotConeAngle = 60
        t.Light.CastShadow = True
        t.Render(ViewPort.RenderScanLineType.Phong)
        Dim iLit As Integer = TestScene.Brightness(t.Pixel(20, 60))
        t.Scene.Shadow = True
        t.Render(ViewPort.RenderScanLineType.Phong)
        Assert.True(TestScene.Brightness(t.Pixel(20, 60)) < iLit \ 2)
    End Sub

    <Fact>
    Public Sub ATransparentMaterialShowsWhatLiesBehind()
        Dim t As New TestScene()
        Dim objBack = New Primitive().Cube()
        t.Scene.Objects.Add(objBack)
        objBack.Position = New Point3D(0, 0, -16000)
        objBack.Scale = New Point3D(6, 6, 0.1)
        objBack.Color = New N3DColor.ColorF(1, 0, 0)
        Dim objMaterial As New N3DMaterial.Phong()
        t.Scene.Materials.Add(objMaterial, "Material")
        t.Cube.Material = objMaterial
        t.Render(ViewPort.RenderScanLineType.Phong)
        Dim cOpaque As Color = t.CentrePixel
        objMaterial.OpacityMap.Intensity = 0.5
        t.Render(ViewPort.RenderScanLineType.Phong)
        Dim cSeen As Color = t.CentrePixel
        ' The back plate is pure red, so half opacity must raise red over green at the centre.
        ' CInt keeps the Byte subtraction from overflowing.
        Assert.True(CInt(cSeen.R) - cSeen.G > CInt(cOpaque.R) - cOpaque.G)
    End Sub

    <Fact>
    Public Sub MovingAndClickingOverTheCubeRaisesTheMouseEventsAndSelectsIt()
        Dim t As New TestScene()
        Dim objControl As New MouseControl
        t.ViewPort.EventControl = objControl
        Dim colEvents As New List(Of String)
        AddHandler t.ViewPort.InstanceMouseEnter, Sub(i, e) colEvents.Add("enter " & i.Name)
        AddHandler t.Cube.MouseEnter, Sub(s, e) colEvents.Add("cube enter")
        AddHandler t.ViewPort.InstanceMouseLeave, Sub(i, e) colEvents.Add("leave " & i.Name)
        AddHandler t.ViewPort.InstanceSelected, Sub(i, e) colEvents.Add("selected " & i.Name)
        AddHandler t.Scene.onSelection, Sub(i) colEvents.Add("scene selection " & i.Name)
        t.Render()

        objControl.MoveTo(80, 60)
        objControl.ClickAt(80, 60)
        objControl.MoveTo(2, 2)

        ' Distinct collapses repeated notifications from the moves and keeps first occurrences in
        ' order. The cube's own MouseEnter comes before the viewport's, the scene selection before
        ' InstanceSelected, and the move to (2, 2) ends with the leave.
        Assert.Equal({"cube enter", "enter Cube", "scene selection Cube", "selected Cube", "leave Cube"}, colEvents.Distinct())
        Assert.True(t.Cube.Selected)
    End Sub

    <Fact>
    Public Sub AnObjectBehindTheCameraIsNotDrawn()
        Dim t As New TestScene()
        ' The other tests place objects at negative Z, in front of the camera. At Z = +10000 the
        ' cube is behind the camera, so the centre must stay white.
        t.Cube.Position = New Point3D(0, 0, 10000)
        t.Render()
        Assert.Equal(White, t.CentrePixel)
    End Sub

    <Fact>
    Public Sub AHiddenObjectIsNeitherDrawnNorPicked()
        Dim t As New TestScene()
        t.Cube.Visible = False
        t.Render()
        Assert.Equal(White, t.CentrePixel)
        ' HitTest at the centre pixel must return no instances while the cube is hidden.
        Assert.Equal(0, t.Camera.HitTest(80, 60, t.ViewPort.ScreenSize).Count)
    End Sub

End Class
