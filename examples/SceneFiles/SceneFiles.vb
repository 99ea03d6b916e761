Imports N3Dv1

''' <summary>
''' The engine as a library: loads the N3D XML scene or imports the mesh (.ply, .pts, .no2, .ns2)
''' named first on the command line, renders it through the scene's camera into the PNG file named
''' second and, when a third name is given, saves the scene there as N3D XML.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SceneFiles <scene.xml | mesh.ply | mesh.pts | mesh.no2> <picture.png> [<scene to save.xml>]")
            Return 2
        End If
        Try
            Dim objScene As Scene = Open(args(0))
            Render(objScene, 320, 240).Save(args(1), Imaging.ImageFormat.Png)
            If args.Length > 2 Then objScene.Save(args(2))
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' A scene file is loaded, and refused when it breaks its schema. A mesh is imported into a new
    ''' scene, which fits it into 4000 units: it is set 8000 units in front of the camera, under a
    ''' light.
    ''' </summary>
    Private Function Open(ByVal strFile As String) As Scene
        Dim objScene As New Scene()
        Dim objMesh As N3DInstance.BaseInstance
        Select Case IO.Path.GetExtension(strFile).ToLowerInvariant
            Case ".xml"
                Return objScene.Load(strFile)
            Case ".ply"
                objMesh = New N3DInstance.N3DObject.ImportPLY(strFile)
            Case ".pts"
                objMesh = New N3DInstance.N3DObject.ImportNurbs(strFile, 16)
            Case ".no2", ".ns2"
                objMesh = New N3DInstance.N3DObject.ImportCompatibility(strFile)
            Case Else
                Throw New ArgumentException("Not a scene or a mesh: " & strFile)
        End Select
        objScene.Objects.Add(objMesh, IO.Path.GetFileNameWithoutExtension(strFile))
        objMesh.Position = New Point3D(0, 0, -8000)
        objScene.Lights.Add(New N3DInstance.Light, "Light").Position = New Point3D(0, 4000, 0)
        Return objScene
    End Function

    ''' <summary>
    ''' A new scene holds its default camera first, so the last camera is the one a loaded file
    ''' brings, where it brings one. Only the instances that render in scanline are drawn, so the
    ''' other cameras leave no outline on the picture.
    ''' </summary>
    Private Function Render(ByVal objScene As Scene, ByVal iWidth As Integer, ByVal iHeight As Integer) As Bitmap
        Dim objViewPort As New ViewPort(DirectCast(objScene.Cameras(objScene.Cameras.Count), N3DInstance.BaseCamera))
        Using objBitmap As New Bitmap(iWidth, iHeight), objGraphics As Graphics = Graphics.FromImage(objBitmap)
            objViewPort.SetScreen(objGraphics, iWidth, iHeight, False)
        End Using
        objViewPort.RenderScanLine(objScene, ViewPort.RenderScanLineType.Phong, True, False, False, False, False, False, False)
        Return DirectCast(objViewPort.Image, Bitmap)
    End Function

End Module
