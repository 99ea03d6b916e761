Imports N3Dv1

''' <summary>
''' A scene as the programs build one: a cube 10000 units in front of the camera, lit by a light
''' beside the camera, and a viewport whose screen is set from a bitmap's Graphics.
''' </summary>
Friend Class TestScene
    Public ReadOnly Scene As New Scene()
    Public ReadOnly Cube As N3DInstance.Object
    Public ReadOnly Light As New N3DInstance.Light
    Public ReadOnly Camera As N3DInstance.BaseCamera
    Public ReadOnly ViewPort As ViewPort

    Public Sub New(Optional ByVal iWidth As Integer = 160, Optional ByVal iHeight As Integer = 120)
        Cube = New Primitive().Cube()
        Scene.Objects.Add(Cube, "Cube")
        Cube.Position = New Point3D(0, 0, -10000)
        Cube.Rotation = New Point3D(20, 30, 0)
        Scene.Lights.Add(Light, "Light")
        Light.Position = New Point3D(0, 3000, 0)
        Light.CanFireEventsMouse = False
        Camera = DirectCast(Scene.Cameras("Camera"), N3DInstance.BaseCamera)
        ViewPort = New ViewPort(Camera)
        Using objBitmap As New Bitmap(iWidth, iHeight), objGraphics As Graphics = Graphics.FromImage(objBitmap)
            ViewPort.SetScreen(objGraphics, iWidth, iHeight, False)
        End Using
    End Sub

    Public Sub Render(Optional ByVal ScanLineType As ViewPort.RenderScanLineType = N3Dv1.ViewPort.RenderScanLineType.Gouraud)
        ViewPort.RenderScanLine(Scene, ScanLineType, False, False, False, False, False, False, False)
    End Sub

    Public Function Pixel(ByVal X As Integer, ByVal Y As Integer) As Color
        Return DirectCast(ViewPort.Image, Bitmap).GetPixel(X, Y)
    End Function

    Public Function CentrePixel() As Color
        Return Pixel(ViewPort.Width \ 2, ViewPort.Height \ 2)
    End Function

    ''' <summary>
    ''' The colours of a picture, row by row.
    ''' </summary>
    Public Shared Function Pixels(ByVal objImage As Image) As Integer()
        Dim objBitmap = DirectCast(objImage, Bitmap)
        Dim arPixels(objBitmap.Width * objBitmap.Height - 1) As Integer
        For i As Integer = 0 To arPixels.Length - 1
            arPixels(i) = objBitmap.GetPixel(i Mod objBitmap.Width, i \ objBitmap.Width).ToArgb
        Next
        Return arPixels
    End Function

    Public Shared Function Brightness(ByVal c As Color) As Integer
        Return CInt(c.R) + c.G + c.B
    End Function
End Class

''' <summary>
''' A control whose mouse events a test raises, as a form's would be raised by the mouse.
''' </summary>
Friend Class MouseControl
    Inherits System.Windows.Forms.Control

    Public Sub MoveTo(ByVal X As Integer, ByVal Y As Integer)
        OnMouseMove(New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.None, 0, X, Y, 0))
    End Sub

    Public Sub ClickAt(ByVal X As Integer, ByVal Y As Integer)
        Dim e As New System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 1, X, Y, 0)
        OnMouseDown(e)
        OnMouseUp(e)
        OnMouseClick(e)
    End Sub
End Class

''' <summary>
''' Reaches into a program's form as the window system and the user would.
''' </summary>
Friend Module FormAccess

    ''' <summary>
    ''' A private field of the form; a WithEvents field is read through its property.
    ''' </summary>
    Public Function Member(ByVal objForm As Object, ByVal strName As String) As Object
        Dim objField = objForm.GetType.GetField(strName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        If objField IsNot Nothing Then Return objField.GetValue(objForm)
        Return objForm.GetType.GetProperty(strName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objForm)
    End Function

    Public Sub Invoke(ByVal objTarget As Object, ByVal objType As Type, ByVal strName As String, ByVal ParamArray arArgs() As Object)
        objType.GetMethod(strName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(objTarget, arArgs)
    End Sub

    ''' <summary>
    ''' Lets the window system apply what the form asked of it.
    ''' </summary>
    Public Sub Pump()
        For i As Integer = 1 To 25
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

End Module
