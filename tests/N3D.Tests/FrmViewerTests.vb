Imports System.Reflection
Imports N3Dv1
Imports Xunit

''' <summary>
''' frmViewer of the massive demo, created and shown as the program shows it. Its Shown builds the
''' 1.6 billion polygon model, which takes seconds, so the tests of a class share one form.
''' </summary>
Public Class MassiveDemoForm
    ''' <summary>
    ''' xUnit builds one MassiveDemoForm for FrmViewerTests and shares it across that class's tests,
    ''' which run one after another, so each test puts back what it changes.
    ''' </summary>
    Public ReadOnly Form As New N3DNetMassiveDemo.frmViewer
    Public ReadOnly DetailAtStart As Integer
    Public ReadOnly PolygonsAtStart As String

    ''' <summary>
    ''' Detail and polygon label are read right after Shown, before the resize to 240 by 300 that
    ''' the tests assume.
    ''' </summary>
    Public Sub New()
        Form.Show()
        Pump()
        DetailAtStart = DirectCast(Model.Shape, N3DShape.Nurbs).Detail
        PolygonsAtStart = Control(Of ToolStripStatusLabel)("lblPoligons").Text
        Form.ClientSize = New Size(240, 300)
        Pump()
    End Sub

    Public ReadOnly Property Scene As Scene
        Get
            Return DirectCast(Member(Form, "m_Scene"), Scene)
        End Get
    End Property

    Public ReadOnly Property Model As N3DInstance.BaseInstance
        Get
            ' Objects(1) is the model in the viewer; the heavy model is Objects(2).
            Return Scene.Objects(1)
        End Get
    End Property

    Public Function Control(Of T)(ByVal strName As String) As T
        Return DirectCast(Member(Form, strName), T)
    End Function

    ''' <summary>
    ''' Clicks RENDER and, once the rows are being traced, does what the test asks; the click returns
    ''' when the render has ended.
    ''' </summary>
    Public Sub Render(Optional ByVal WhileRendering As Action = Nothing)
        ' Ticks every 50 ms while the click runs the render; once the status reads Rendering... it
        ' stops itself first, so the action runs once.
        Dim objTimer As New Timer With {.Interval = 50}
        AddHandler objTimer.Tick, Sub()
                                      If Control(Of ToolStripStatusLabel)("lblStatus").Text <> "Rendering..." Then Exit Sub
                                      objTimer.Stop()
                                      If WhileRendering IsNot Nothing Then WhileRendering()
                                  End Sub
        objTimer.Start()
        Control(Of Button)("cmdRT").PerformClick()
        ' Disposing the timer after the click returns stops it even if the status never read
        ' Rendering...
        objTimer.Dispose()
    End Sub

    Public Function PictureSize() As Size
        Return Control(Of PictureBox)("picRT").ClientSize
    End Function
End Class

Public Class FrmViewerTests
    Implements IClassFixture(Of MassiveDemoForm)

    Private ReadOnly f As MassiveDemoForm

    Public Sub New(ByVal Fixture As MassiveDemoForm)
        f = Fixture
    End Sub

    Private ReadOnly Property Viewer As GalroFen.N3DViewer
        Get
            Return f.Control(Of GalroFen.N3DViewer)("N3DViewer1")
        End Get
    End Property

    <Fact>
    Public Sub ShownBuildsTheModelTheMaterialsAndTheHeavyModel()
        ' 16 and 450 are the values recorded before any test changed the detail.
        Assert.Equal(16, f.DetailAtStart)
        Assert.Equal("Poligons: 450", f.PolygonsAtStart)
        For Each strName In {"Phong", "Ashikhmin", "BlinnOrenNayar", "PhongNoise"}
            ' Each material is stored with its own name as key.
            Assert.Equal(strName, f.Scene.Materials(strName).Key)
        Next
        Dim objHeavy = f.Scene.Objects(2)
        ' The heavy model's polygon count must lie between 1.55 and 1.65 billion, and it starts
        ' hidden.
        Assert.InRange(DirectCast(objHeavy.Shape, N3DShape.MeshInstance).PoligonsCount, 1550000000, 1650000000)
        Assert.False(objHeavy.Visible)
        Assert.Same(f.Scene.Cameras(1), Viewer.Camera)
    End Sub

    <Fact>
    Public Sub TheDetailComboChangesThePolygonCountAndThePicture()
        Dim arBefore = TestScene.Pixels(Viewer.ViewPort.Image)
        ' Selecting "32" sets the detail, relabels the count and changes the picture; the last
        ' line puts 16 back.
        f.Control(Of ComboBox)("cmbDefinition").SelectedItem = "32"
        Assert.Equal(32, DirectCast(f.Model.Shape, N3DShape.Nurbs).Detail)
        Assert.Equal("Poligons: 1,922", f.Control(Of ToolStripStatusLabel)("lblPoligons").Text)
        Assert.NotEqual(arBefore, TestScene.Pixels(Viewer.ViewPort.Image))
        f.Control(Of ComboBox)("cmbDefinition").SelectedItem = "16"
    End Sub

    <Fact>
    Public Sub EachMaterialOfTheComboLooksDifferent()
        ' PixelShade lets the material show in the picture; Wireframe is restored after the loop.
        Viewer.RenderType = GalroFen.N3DViewer.Type_RenderType.PixelShade
        Dim colPictures As New List(Of Integer())
        For i As Integer = 0 To 3
            f.Control(Of ComboBox)("cmbMaterial").SelectedIndex = i
            Assert.Same(f.Scene.Materials({"Phong", "Ashikhmin", "BlinnOrenNayar", "PhongNoise"}(i)), f.Model.Material)
            colPictures.Add(TestScene.Pixels(Viewer.ViewPort.Image))
        Next
        Viewer.RenderType = GalroFen.N3DViewer.Type_RenderType.Wireframe
        ' Joining each picture into a string lets Distinct compare them by content: four
        ' materials, four different pictures.
        Assert.Equal(4, colPictures.Select(Function(ar) String.Join(",", ar)).Distinct.Count)
    End Sub

    ''' <summary>
    ''' Chooses a colour in the dialog that the C button opens and presses its OK.
    ''' </summary>
    Private Sub ChooseColour(ByVal cColour As Color)
        ' The dialog opens on the wanted colour; ShowDialog blocks, so a timer presses OK after
        ' 200 ms through ColorDialog's non-public okButton field.
        Dim objDialog = f.Control(Of ColorDialog)("ColorDialog1")
        objDialog.Color = cColour
        Dim objTimer As New Timer With {.Interval = 200}
        AddHandler objTimer.Tick, Sub()
                                      objTimer.Stop()
                                      DirectCast(GetType(ColorDialog).GetField("okButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(objDialog), Button).PerformClick()
                                  End Sub
        objTimer.Start()
        f.Control(Of Button)("cmdMaterialColor").PerformClick()
        objTimer.Dispose()
    End Sub

    <Fact>
    Public Sub TheColourButtonColoursTheMaterialOrElseTheObject()
        f.Control(Of ComboBox)("cmbMaterial").SelectedIndex = 0
        ChooseColour(Color.Red)
        ' With a material on the model, the colour goes into the material's colour map input.
        Assert.Equal(New N3DColor.ColorF(Color.Red).ToColor(True), f.Scene.Materials("Phong").ColorMap.InConnection.GetValue.ToColor(True))

        ' Without a material the button colours the object itself; selecting index 1 afterwards
        ' puts a material back.
        f.Model.Material = Nothing
        ChooseColour(Color.Blue)
        Assert.Equal(Color.Blue.ToArgb, f.Model.Color.ToColor(True).ToArgb)
        f.Control(Of ComboBox)("cmbMaterial").SelectedIndex = 1
    End Sub

    <Fact>
    Public Sub ClickingTheModelShowsTheRotationGizmoAndDraggingTurnsIt()
        Dim objPicture As Control = Viewer.Controls.OfType(Of PictureBox).Single
        Dim p As PointF2D = f.Model.get_PerspectiveCenter()
        Dim x As Integer = CInt(p.pX), y As Integer = CInt(p.pY)
        Dim pStart As Point3D = f.Model.Rotation

        ' Pressing on the model's centre makes the scene hold a RotationXY gizmo linked to the
        ' model; dragging 20 right and 10 down with the button held turns it.
        Invoke(objPicture, GetType(Control), "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        Dim objGizmo = DirectCast(f.Scene.AllInstances("RotationXY"), N3DEditing.N3DRotationXY)
        Assert.Same(f.Model, objGizmo.InstanceLinked)
        Invoke(objPicture, GetType(Control), "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x + 20, y + 10, 0))
        Invoke(objPicture, GetType(Control), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x + 20, y + 10, 0))

        Assert.NotEqual(pStart, f.Model.Rotation)
    End Sub

    <Fact>
    Public Sub RenderRaytracesTheHeavyModelAndViewerReturns()
        f.Render()
        Dim szPicture As Size = f.PictureSize
        ' One ray per pixel of the picture box: the total equals width times height.
        Assert.Equal(szPicture.Width * szPicture.Height, CInt(Ray.TotalCount))
        Assert.Contains(TestScene.Pixels(Viewer.ViewPort.Image), Function(c) c <> Color.White.ToArgb)
        Assert.StartsWith("Time: ", f.Control(Of ToolStripStatusLabel)("lblStatus").Text)
        ' The render carries the model's rotation over to the heavy model.
        Assert.Equal(f.Model.Rotation, f.Scene.Objects(2).Rotation)

        ' Returning to the viewer swaps visibility: viewer and model shown, picture box and heavy
        ' model hidden.
        f.Control(Of Button)("cmdViewer").PerformClick()
        Assert.True(Viewer.Visible)
        Assert.False(f.Control(Of PictureBox)("picRT").Visible)
        Assert.True(f.Model.Visible)
        Assert.False(f.Scene.Objects(2).Visible)
    End Sub

    <Fact>
    Public Sub StopCancelsTheRender()
        ' Clicking RENDER again while rows are traced stops the render, so at least one ray but
        ' fewer than one per pixel is cast.
        f.Render(Sub() f.Control(Of Button)("cmdRT").PerformClick())
        Dim szPicture As Size = f.PictureSize
        Assert.InRange(CInt(Ray.TotalCount), 1, szPicture.Width * szPicture.Height - 1)
        f.Control(Of Button)("cmdViewer").PerformClick()
        ' After the stopped render the viewer must still follow the window's width, and 240 by 300
        ' is then put back.
        f.Form.ClientSize = New Size(250, 300)
        Pump()
        Assert.Equal(250, Viewer.Width)
        f.Form.ClientSize = New Size(240, 300)
        Pump()
    End Sub

    <Fact>
    Public Sub ResizingKeepsTheViewerAndThePictureFillingTheWindow()
        f.Form.ClientSize = New Size(260, 320)
        Pump()
        Dim objStrip = f.Control(Of StatusStrip)("StatusStrip1")
        ' The viewer fills the width and the height between its top and the status strip, and the
        ' picture box lies exactly over it.
        Assert.Equal(New Size(260, 320 - Viewer.Top - objStrip.Height), Viewer.Size)
        Assert.Equal(Viewer.Bounds, f.Control(Of PictureBox)("picRT").Bounds)
        f.Form.ClientSize = New Size(240, 300)
        Pump()
    End Sub

End Class

Public Class FrmViewerClosingTests

    <Fact>
    Public Sub ClosingTheWindowCancelsTheRenderThenCloses()
        ' A form of its own, not the shared fixture, since closing disposes it.
        Dim f As New MassiveDemoForm
        Dim szPicture As Size = f.PictureSize
        ' Closing from inside the render must cancel it part way and then dispose the form.
        f.Render(Sub() f.Form.Close())
        Assert.InRange(CInt(Ray.TotalCount), 1, szPicture.Width * szPicture.Height - 1)
        Assert.True(f.Form.IsDisposed)
    End Sub

End Class
