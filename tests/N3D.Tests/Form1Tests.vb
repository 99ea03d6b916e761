Imports System.Reflection
Imports N3Dv1
Imports Xunit

''' <summary>
''' Form1 of the nine-cubes program, created and shown as the program shows it. It is never
''' closed: closing it ends the process.
''' </summary>
Public Class Form1Tests

    ''' <summary>
    ''' Show raises Load, and one pass of the message loop handles pending messages before the test
    ''' reads the scene or the image.
    ''' </summary>
    Private Shared Function ShowForm() As N3DInterface.Form1
        Dim objForm As New N3DInterface.Form1
        objForm.Show()
        Application.DoEvents()
        Return objForm
    End Function

    ''' <summary>
    ''' CInt rounds the projected centre to whole pixels, halves going to the even number.
    ''' </summary>
    Private Shared Function CentreOf(ByVal objInstance As N3DInstance.BaseInstance) As Point
        Dim p As PointF2D = objInstance.get_PerspectiveCenter()
        Return New Point(CInt(p.pX), CInt(p.pY))
    End Function

    Private Shared Sub MouseOver(ByVal objForm As Form, ByVal Method As String, ByVal p As Point, ByVal Button As MouseButtons)
        Invoke(objForm, GetType(Control), Method, New MouseEventArgs(Button, 0, p.X, p.Y, 0))
    End Sub

    ''' <summary>
    ''' A pure white pixel is taken as background.
    ''' </summary>
    Private Shared Function IsBackground(ByVal objViewPort As ViewPort, ByVal p As Point) As Boolean
        Return DirectCast(objViewPort.Image, Bitmap).GetPixel(p.X, p.Y).ToArgb = Color.White.ToArgb
    End Function

    <Fact>
    Public Sub AfterLoadTheSceneHoldsNineCubesDrawnOnTheImage()
        Dim objForm = ShowForm()
        Dim objScene = DirectCast(Member(objForm, "m_Scene"), Scene)
        Dim objViewPort = DirectCast(Member(objForm, "m_ViewPort"), ViewPort)
        Assert.Equal(9, objScene.Objects.Count)
        ' Cubo5's centre must be drawn on, while a point 2 pixels in from the bottom-left corner
        ' stays background.
        Assert.False(IsBackground(objViewPort, CentreOf(objScene.Objects("Cubo5"))))
        Assert.True(IsBackground(objViewPort, New Point(2, objViewPort.Height - 2)))
    End Sub

    <Fact>
    Public Sub HoveringACubeTurnsItDarkGoldenrodAndLeavingRestoresIt()
        Dim objForm = ShowForm()
        Dim objCube = DirectCast(Member(objForm, "m_objCubo5"), N3DInterface.N3DInterface)
        ' Read through ToColor(True) here and after leaving, so both values compare in one form.
        Dim cOwn As Color = objCube.Color.ToColor(True)

        MouseOver(objForm, "OnMouseMove", CentreOf(objCube), MouseButtons.None)
        Assert.Equal(New N3DColor.ColorF(Color.DarkGoldenrod), objCube.Color)
        Assert.Equal(Cursors.Hand, objForm.Cursor)

        ' (2, 2) lies off every cube, so moving there must restore the colour and the default
        ' cursor.
        MouseOver(objForm, "OnMouseMove", New Point(2, 2), MouseButtons.None)
        Assert.Equal(cOwn, objCube.Color.ToColor(True))
        Assert.Equal(Cursors.Default, objForm.Cursor)
    End Sub

    <Fact>
    Public Sub AClickSpinsTheCubeInTheIdleLoopWhileTheOthersKeepStill()
        Dim objForm = ShowForm()
        Dim objCube = DirectCast(Member(objForm, "m_objCubo1"), N3DInterface.N3DInterface)
        Dim objOther = DirectCast(Member(objForm, "m_objCubo2"), N3DInterface.N3DInterface)
        Dim strStart As String = objCube.QuaternionTransform.ToString

        MouseOver(objForm, "OnMouseDown", CentreOf(objCube), MouseButtons.Left)
        Assert.True(objCube.Animation)
        ' The pause lets time pass between the click and the idle step, which is called directly
        ' below.
        Threading.Thread.Sleep(100)
        Invoke(objForm, objForm.GetType, "OnApplicationIdle", objForm, EventArgs.Empty)

        ' The quaternion's text shows the clicked cube turned while the second cube kept still.
        Assert.NotEqual(strStart, objCube.QuaternionTransform.ToString)
        Assert.Equal(strStart, objOther.QuaternionTransform.ToString)
    End Sub

    <Fact>
    Public Sub TheDirectXPathDrawsTheProjectedTrianglesAsThreeVerticesEach()
        Dim objForm = ShowForm()
        Dim objCheck = DirectCast(Member(objForm, "CheckBox2"), CheckBox)
        objCheck.Checked = True
        ' Setting Checked does not raise Click, so the click handler is called by hand.
        Invoke(objForm, objForm.GetType, "CheckBox2_Click", objCheck, EventArgs.Empty)
        Invoke(objForm, objForm.GetType, "Render")

        Dim objViewPort = DirectCast(Member(objForm, "m_ViewPort"), ViewPort)
        Dim arVertices = DirectCast(Member(objForm, "m_list"), Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored())
        Dim objTriangle = objViewPort.Gouraud2DTrianglesBuffer(0)
        ' Three vertices per projected triangle, in buffer order: vertices 0 to 2 carry the first
        ' triangle's X values, rounded by CInt, and vertex 1 its second colour.
        Assert.Equal(objViewPort.Gouraud2DTrianglesBuffer.Length * 3, arVertices.Length)
        Assert.Equal({objTriangle.V1X, objTriangle.V2X, objTriangle.V3X}, {CInt(arVertices(0).X), CInt(arVertices(1).X), CInt(arVertices(2).X)})
        Assert.Equal(objTriangle.C2, arVertices(1).Color)
        Assert.NotNull(Member(objForm, "m_device"))

        ' Unchecking and calling the handler again must release the device.
        objCheck.Checked = False
        Invoke(objForm, objForm.GetType, "CheckBox2_Click", objCheck, EventArgs.Empty)
        Assert.Null(Member(objForm, "m_device"))
    End Sub

    <Fact>
    Public Sub ResizingDrawsTheSceneAtTheNewSize()
        Dim objForm = ShowForm()
        Dim objViewPort = DirectCast(Member(objForm, "m_ViewPort"), ViewPort)
        objForm.ClientSize = New Size(300, 200)
        Pump()
        Dim szSmall As Size = objViewPort.Image.Size
        objForm.ClientSize = New Size(400, 250)
        Pump()
        ' The image follows the client area, so growing it by 100 by 50 grows the image by the
        ' same.
        Assert.Equal(New Size(szSmall.Width + 100, szSmall.Height + 50), objViewPort.Image.Size)
        Assert.False(IsBackground(objViewPort, CentreOf(DirectCast(Member(objForm, "m_Scene"), Scene).Objects("Cubo5"))))
    End Sub

End Class
