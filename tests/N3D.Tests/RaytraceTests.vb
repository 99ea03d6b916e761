Imports System.IO
Imports N3Dv1
Imports Xunit

''' <summary>
''' Each test traces a 40 x 30 TestScene, so GetPixel(20, 15) is the centre. Most tests compare
''' pixels or summed brightness between two traces that differ in one setting.
''' </summary>
Public Class RaytraceTests

    ''' <summary>
    ''' Built with FromArgb rather than as a named colour, because Color equality also compares the
    ''' named state and GetPixel returns unnamed colours. Blue therefore equals a traced blue pixel.
    ''' </summary>
    Private Shared ReadOnly Blue As Color = Color.FromArgb(0, 0, 255)

    ''' <summary>
    ''' Traces into the viewport and returns its image as a Bitmap; DirectCast throws
    ''' InvalidCastException if the image is another Image type.
    ''' </summary>
    Private Shared Function Trace(ByVal t As TestScene) As Bitmap
        t.Scene.RayTracing(t.ViewPort)
        Return DirectCast(t.ViewPort.Image, Bitmap)
    End Function

    ''' <summary>
    ''' Sums the Brightness of every pixel into the implicit function variable, which starts at 0;
    ''' Long leaves room for large totals.
    ''' </summary>
    Private Shared Function TotalBrightness(ByVal objBitmap As Bitmap) As Long
        For Each iColour In TestScene.Pixels(objBitmap)
            TotalBrightness += TestScene.Brightness(Color.FromArgb(iColour))
        Next
    End Function

    <Fact>
    Public Sub RaytracingDrawsTheHitOverTheBackgroundColour()
        Dim t As New TestScene(40, 30)
        t.Scene.RTParameters.BackGroundColor = New N3DColor.ColorF(Blue)
        Trace(t)
        Assert.NotEqual(Blue, t.CentrePixel)
        Assert.Equal(Blue, t.Pixel(1, 1))
        ' Ray.TotalCount is read through the type, so it is a shared count, and it must be above
        ' zero after a trace.
        Assert.True(Ray.TotalCount > 0)
    End Sub

    <Fact>
    Public Sub OctreeOnAndOffGiveTheSamePicture()
        Dim t As New TestScene(40, 30)
        ' The sphere is placed away from the cube so the scene holds more than one object. The
        ' octree and plain traces must agree pixel for pixel.
        Dim objSphere = New Primitive().Sphere(16)
        t.Scene.Objects.Add(objSphere)
        objSphere.Position = New Point3D(2000, 1000, -12000)
        Dim arOn = TestScene.Pixels(Trace(t))
        t.Scene.RTParameters.Octree = False
        Assert.Equal(arOn, TestScene.Pixels(Trace(t)))
    End Sub

    <Fact>
    Public Sub ShadowsDarkenWhatTheLightCannotSee()
        Dim t As New TestScene(40, 30)
        Dim objWall = New Primitive().Cube()
        t.Scene.Objects.Add(objWall)
        objWall.Position = New Point3D(0, 0, -20000)
        objWall.Scale = New Point3D(20, 20, 1)
        ' CastShadow is already on for the first trace, so the two traces differ only in
        ' Scene.Shadow, and the summed brightness must fall.
        t.Light.CastShadow = True
        Dim iLit As Long = TotalBrightness(Trace(t))
        t.Scene.Shadow = True
        Assert.True(TotalBrightness(Trace(t)) < iLit)
    End Sub

    <Fact>
    Public Sub AReflectingCubeShowsTheRedCubeBehindTheCamera()
        Dim t As New TestScene(40, 30)
        t.Cube.Rotation = Point3D.Zero
        Dim objRed = New Primitive().Cube()
        t.Scene.Objects.Add(objRed)
        ' Z = +10000 puts the red cube behind the camera, where only a reflection can bring it
        ' into view.
        objRed.Position = New Point3D(0, 0, 10000)
        objRed.Scale = New Point3D(10, 10, 1)
        objRed.Color = New N3DColor.ColorF(Color.Red)
        Dim objMirror As New N3DMaterial.Phong
        t.Scene.Materials.Add(objMirror, "Mirror")
        t.Cube.Material = objMirror
        Dim cDull As Color = Trace(t).GetPixel(20, 15)
        objMirror.ReflectMap.Intensity = 1
        Dim cMirror As Color = Trace(t).GetPixel(20, 15)
        ' Each R is widened with CInt before the subtraction, because Byte minus Byte stays Byte
        ' in Visual Basic and a negative result would throw OverflowException. The red-over-blue
        ' margin at the centre must grow once the mirror reflects fully.
        Assert.True(CInt(cMirror.R) - cMirror.B > CInt(cDull.R) - cDull.B)
    End Sub

    <Fact>
    Public Sub GlassShowsTheColourOfTheWallBehindIt()
        Dim t As New TestScene(40, 30)
        t.Cube.Rotation = Point3D.Zero
        t.Cube.Material = New N3DMaterial.Glass
        Dim objWall = New Primitive().Cube()
        t.Scene.Objects.Add(objWall)
        objWall.Position = New Point3D(0, 0, -20000)
        objWall.Scale = New Point3D(20, 20, 1)
        objWall.Color = New N3DColor.ColorF(Color.Red)
        ' Only the wall colour changes between the two traces. A larger red-over-blue margin with
        ' the red wall shows that the glass passes on the colour of the wall behind it.
        Dim cRed As Color = Trace(t).GetPixel(20, 15)
        objWall.Color = New N3DColor.ColorF(Blue)
        Dim cBlue As Color = Trace(t).GetPixel(20, 15)
        Assert.True(CInt(cRed.R) - cRed.B > CInt(cBlue.R) - cBlue.B)
    End Sub

    <Fact>
    Public Sub ChannelsSplitDiffuseFromSpecular()
        Dim t As New TestScene(40, 30)
        t.Scene.RTParameters.RTChannels = Scene.RTChannels.Diffuse
        Dim arDiffuse = TestScene.Pixels(Trace(t))
        t.Scene.RTParameters.RTChannels = Scene.RTChannels.Specular
        Assert.NotEqual(arDiffuse, TestScene.Pixels(Trace(t)))
    End Sub

    <Theory>
    <InlineData(Scene.RTAntiAliasingEnum.AA4)>
    <InlineData(Scene.RTAntiAliasingEnum.GeometricAdaptive)>
    <InlineData(Scene.RTAntiAliasingEnum.HaltonAdaptive)>
    Public Sub AntialiasingSoftensTheEdges(ByVal Antialiasing As Scene.RTAntiAliasingEnum)
        Dim t As New TestScene(40, 30)
        ' The threshold is set to Low before both traces. Blended edge shades must raise the
        ' number of distinct pixel colours above the hard render, and each of the three modes runs
        ' as its own case.
        t.Scene.RTParameters.AntialiasThreshold = ThreeStates.Low
        Dim iHard As Integer = TestScene.Pixels(Trace(t)).Distinct.Count
        t.Scene.RTParameters.Antialiasing = Antialiasing
        Assert.True(TestScene.Pixels(Trace(t)).Distinct.Count > iHard)
    End Sub

    <Fact>
    Public Sub MonteCarloRendersTheCube()
        Dim t As New TestScene(40, 30)
        t.Scene.RTParameters.RTEngines = Scene.RTEngines.MonteCarlo
        Trace(t)
        Assert.NotEqual(Color.White, t.CentrePixel)
        ' ToArgb is compared because Color.White is a named colour and would not equal the unnamed
        ' colour GetPixel returns, even for pure white.
        Assert.Equal(Color.White.ToArgb, t.Pixel(1, 1).ToArgb)
    End Sub

    <Fact>
    Public Sub InstancedMeshesAreRaytraced()
        Dim t As New TestScene(40, 30)
        t.Cube.Visible = False
        Dim objPrimitive As New Primitive()
        Dim objInstances As New N3DShape.MeshInstance
        ' The sphere's mesh is loaded into a MeshInstance, and the cube shape is set for
        ' instancing. The default cube is hidden, so anything at the centre comes from this
        ' object.
        objInstances.FromMesh(DirectCast(objPrimitive.Sphere(8).Shape, N3DShape.Mesh))
        objInstances.SetShapeInstancing(objPrimitive.Cube().Shape)
        Dim objMassive As New N3DInstance.Object
        objMassive.Shape = objInstances
        t.Scene.Objects.Add(objMassive)
        objMassive.Position = New Point3D(0, 0, -10000)
        objMassive.Scale = New Point3D(20, 20, 20)
        Trace(t)
        Assert.NotEqual(Color.White, t.CentrePixel)
    End Sub

    <Fact>
    Public Sub CancelStopsAfterTheFirstRow()
        Dim t As New TestScene(40, 30)
        t.Scene.RTParameters.BackGroundColor = New N3DColor.ColorF(Blue)
        Dim sPercentage As Single
        ' Both handlers take ByRef parameters. The precalc handler keeps the last percentage
        ' reported, and that must end at 100.
        AddHandler t.Scene.onPrecalcRaytracing, Sub(ByRef Percentage As Single, ByRef Nodes As Integer) sPercentage = Percentage
        Dim iRows As Integer
        ' Setting Cancel on the first row callback must stop the trace after one row. Row 0 shows
        ' the blue background, while row 29 is never painted blue.
        AddHandler t.Scene.onRaytracing, Sub(ByRef Cancel As Boolean)
                                             iRows += 1
                                             Cancel = True
                                         End Sub
        Trace(t)
        Assert.Equal(100.0F, sPercentage)
        Assert.Equal(1, iRows)
        Assert.Equal(Blue, t.Pixel(1, 0))
        Assert.NotEqual(Blue, t.Pixel(1, 29))
    End Sub

    <Fact>
    Public Sub AnEnvironmentBitmapReplacesTheBackground()
        ' The lime 8 x 8 bitmap is written to the temp folder because EnvironmentBitmap loads from
        ' a file name.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "n3d-environment.bmp")
        Using objBitmap As New Bitmap(8, 8), g As Graphics = Graphics.FromImage(objBitmap)
            g.Clear(Color.Lime)
            objBitmap.Save(strFile, Imaging.ImageFormat.Bmp)
        End Using
        Dim t As New TestScene(40, 30)
        Dim objEnvironment As New N3DShader.EnvironmentBitmap
        objEnvironment.FileName = strFile
        ' Links the environment map's input to the shader's colour output. The corner (1, 1)
        ' misses every object and must come out strongly green.
        t.Scene.EnvironmentMap.InConnection.LinkedConnection = objEnvironment.Out_Color
        Dim cMiss As Color = Trace(t).GetPixel(1, 1)
        Assert.True(cMiss.G > 200 AndAlso cMiss.R < 50 AndAlso cMiss.B < 50)
    End Sub

    ''' <summary>
    ''' A Radiance picture of 8 x 2 pixels whose rows are each one run-length colour.
    ''' </summary>
    Private Shared Function WriteHdr(ByVal strResolution As String, ByVal ParamArray arRows As Byte()()) As String
        ' The file name is the resolution line with its spaces removed, so "-Y 2 +X 8" becomes
        ' n3d--Y2+X8.hdr and each layout gets its own file. The header lines, a blank line and the
        ' resolution line follow the Radiance text format.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "n3d-" & strResolution.Replace(" ", "") & ".hdr")
        Using objFile As New FileStream(strFile, FileMode.Create)
            Dim arHeader = System.Text.Encoding.ASCII.GetBytes("#?RADIANCE" & vbLf & "FORMAT=32-bit_rle_rgbe" & vbLf & vbLf & strResolution & vbLf)
            objFile.Write(arHeader, 0, arHeader.Length)
            For Each arRGBE In arRows
                ' Each scanline uses the Radiance run-length form: the bytes 2, 2, then the width
                ' 8 as high and low byte. Then, for each of the four RGBE channels, a run byte of
                ' 128 + 8 (a run of eight) is followed by the repeated value.
                objFile.Write({2, 2, 0, 8}, 0, 4)
                For iChannel As Integer = 0 To 3
                    objFile.WriteByte(128 + 8)
                    objFile.WriteByte(arRGBE(iChannel))
                Next
            Next
        End Using
        Return strFile
    End Function

    <Fact>
    Public Sub HdrPicturesLoadWithTheirValuesAndFlips()
        Dim arRed = New Byte() {255, 0, 0, 136}, arBlue = New Byte() {0, 0, 255, 136}
        Dim objHDR As New N3DDrawing.HDR
        objHDR.Exposure = 0
        objHDR.Gamma = 1
        ' Exposure and Gamma are set before loading. Rows are written red then blue, and with -Y
        ' the blue row reads back at y = 0 and the red row at y = 1.
        objHDR.FileName = WriteHdr("-Y 2 +X 8", arRed, arBlue)
        Assert.Equal(New Size(8, 2), objHDR.Size)
        Assert.InRange(objHDR.GetValue(7, 0).B, 0.99F, 1.01F)
        Assert.InRange(objHDR.GetValue(7, 1).R, 0.99F, 1.01F)

        ' +Y reverses the row order, so red is expected at y = 0 and blue at y = 1. Every row is a
        ' single colour, so the -X flip cannot show in these values.
        objHDR.FileName = WriteHdr("+Y 2 -X 8", arRed, arBlue)
        Assert.InRange(objHDR.GetValue(0, 0).R, 0.99F, 1.01F)
        Assert.InRange(objHDR.GetValue(0, 1).B, 0.99F, 1.01F)

        ' "-Y 2 +Y 8" names the Y axis twice, and loading it must throw.
        Assert.ThrowsAny(Of Exception)(Sub() objHDR.FileName = WriteHdr("-Y 2 +Y 8", arRed, arBlue))
    End Sub

    <Fact>
    Public Sub AProbeLightsTheSideOfItsBrightHalf()
        Dim objProbe As New N3DNode.ProbeToIrradiance
        objProbe.Gamma = 1
        ' The first written row is all zero bytes and the second is bright. The probe is sampled
        ' with a normal along -Y and then along +Y, and the -Y sample must be brighter.
        objProbe.FileName = WriteHdr("-Y 2 +X 8", New Byte() {0, 0, 0, 0}, New Byte() {255, 255, 255, 136})
        objProbe.In_Point.SetValue(New Point3D(0, -1, 0))
        objProbe.GetElaboration()
        Dim sBright As Single = objProbe.Out_Color.GetValue.R
        objProbe.In_Point.SetValue(New Point3D(0, 1, 0))
        objProbe.GetElaboration()
        Assert.True(sBright > objProbe.Out_Color.GetValue.R)
    End Sub

End Class
