Imports System.Diagnostics
Imports System.IO
Imports System.Xml.Linq
Imports N3Dv1
Imports N3Dv1.N3DUndo
Imports Xunit

''' <summary>
''' N3D XML files, imports, undo and the element dialogs. Load validates against the schemas that
''' lie beside the program, so loading runs through the SceneFiles example, started as its README
''' command starts it.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' Every file the tests write goes into one folder under the system temp path, and a later run
    ''' overwrites files of the same name.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "n3d-files")

    ''' <summary>
    ''' Creating a folder that already exists does nothing; the file itself is not created here.
    ''' </summary>
    Private Shared Function TempFile(ByVal strName As String) As String
        Directory.CreateDirectory(Folder)
        Return Path.Combine(Folder, strName)
    End Function

    ''' <summary>
    ''' Runs the example on the arguments; returns its exit code and what it wrote to stderr.
    ''' </summary>
    Private Shared Function SceneFiles(ByVal ParamArray arArgs() As String) As Tuple(Of Integer, String)
        ' Runs the example under mono, with its path and each argument wrapped in double quotes so
        ' that a path with spaces stays one argument.
        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SceneFiles.exe") & """ " & String.Join(" ", arArgs.Select(Function(s) """" & s & """"))) With {
            .UseShellExecute = False, .RedirectStandardError = True}
        Using objProcess = Process.Start(objStart)
            ' Stderr is read to its end before WaitForExit, so the child cannot stall on a full
            ' pipe while the test waits for it to exit.
            Dim strError As String = objProcess.StandardError.ReadToEnd
            objProcess.WaitForExit()
            Return Tuple.Create(objProcess.ExitCode, strError)
        End Using
    End Function

    ''' <summary>
    ''' Each node of a file, by its class, name and attributes; connection ids are left out.
    ''' </summary>
    Private Shared Function Nodes(ByVal strFile As String) As List(Of String)
        ' Keeps each element carrying a class attribute, except elements named class, and writes
        ' its attributes in document order as name=value joined by spaces; namespace declarations
        ' are dropped so that two files compare by content.
        Return XDocument.Load(strFile).Descendants.Where(Function(e) e.Attribute("class") IsNot Nothing AndAlso e.Name.LocalName <> "class").
            Select(Function(e) String.Join(" ", e.Attributes.Where(Function(a) Not a.IsNamespaceDeclaration).Select(Function(a) a.Name.LocalName & "=" & a.Value))).ToList
    End Function

    ''' <summary>
    ''' Builds a known scene at 320 by 240 and saves it; the optional ByRef hands the scene back to
    ''' a caller that renders it again.
    ''' </summary>
    Private Shared Function SavedScene(Optional ByRef t As TestScene = Nothing) As String
        t = New TestScene(320, 240)
        t.Cube.Shape = New N3DShape.Primitive.Cube
        t.Cube.Position = New Point3D(100, 200, -9000)
        t.Cube.Color = New N3DColor.ColorF(Color.Orange)
        Dim objPhong As New N3DMaterial.Phong
        t.Scene.Materials.Add(objPhong, "Phong")
        t.Cube.Material = objPhong
        ' Linking a noise shader into the colour map puts a node network in the file, which the
        ' load test then looks for by its class name.
        objPhong.ColorMap.InConnection.LinkedConnection = New N3DShader.SurfaceNoise3D().Out_Color
        t.Scene.Objects.Add(New N3DInstance.N3DObject.Torus(12), "Torus").Position = New Point3D(3000, 0, -12000)
        t.Scene.Objects.Add(New N3DInstance.N3DObject.GeoSphere(2, N3DShape.Primitive.GeoSphere.GeoEnum.Octa), "Octa").Position = New Point3D(-3000, 0, -9000)
        t.Camera.Zoom = 50
        t.Light.Name = "Light"
        t.Light.Value = 0.7
        Dim strFile As String = TempFile("scene.xml")
        t.Scene.Save(strFile)
        Return strFile
    End Function

    <Fact>
    Public Sub ASavedSceneLoadsBackWithItsObjectsMaterialsLightsAndCamera()
        Dim t As TestScene = Nothing
        Dim strFile As String = SavedScene(t)
        Dim strAgain As String = TempFile("again.xml")
        ' Arguments are the saved file, a PNG to render into and a file to save the loaded scene
        ' to; exit code 0 means both were written.
        Dim objResult = SceneFiles(strFile, TempFile("scene.png"), strAgain)
        Assert.Equal(0, objResult.Item1)

        Dim colAgain = Nodes(strAgain)
        ' Every node of the first save must turn up in the second, so nothing is lost through load
        ' and save; the second may hold more.
        For Each strNode In Nodes(strFile)
            Assert.Contains(strNode, colAgain)
        Next
        Assert.Contains(colAgain, Function(s) s.Contains("N3Dv1.N3DShader.SurfaceNoise3D"))
        t.Render(ViewPort.RenderScanLineType.Phong)
        ' Rendering the same scene here with Phong scan lines must give the same pixels as the PNG
        ' the example rendered from the loaded file.
        Assert.Equal(TestScene.Pixels(t.ViewPort.Image), TestScene.Pixels(New Bitmap(TempFile("scene.png"))))
    End Sub

    <Fact>
    Public Sub AFileThatBreaksItsSchemaIsRefusedWithTheReason()
        Dim strFile As String = SavedScene()
        ' Only one attribute value changes, to one that the schema type does not allow.
        File.WriteAllText(strFile, File.ReadAllText(strFile).Replace("visible=""true""", "visible=""maybe"""))
        Dim objResult = SceneFiles(strFile, TempFile("refused.png"))
        ' A refused file ends the example with exit code 1, the schema's reason on stderr and no
        ' picture written.
        Assert.Equal(1, objResult.Item1)
        Assert.Contains("'visible' attribute is invalid", objResult.Item2)
        Assert.False(File.Exists(TempFile("refused.png")))
    End Sub

    ''' <summary>
    ''' Writes an ASCII header for 4 vertices of three floats and 2 faces, each face a byte count
    ''' followed by int indices, in the given format, then the body the caller supplies.
    ''' </summary>
    Private Shared Sub WritePly(ByVal strFile As String, ByVal strFormat As String, ByVal Body As Action(Of BinaryWriter))
        Using objWriter As New BinaryWriter(File.Create(strFile))
            objWriter.Write(System.Text.Encoding.ASCII.GetBytes("ply" & vbLf & "format " & strFormat & " 1.0" & vbLf & "element vertex 4" & vbLf &
                "property float x" & vbLf & "property float y" & vbLf & "property float z" & vbLf &
                "element face 2" & vbLf & "property list uchar int vertex_indices" & vbLf & "end_header" & vbLf))
            Body(objWriter)
        End Using
    End Sub

    Private Shared Function Counts(ByVal objInstance As N3DInstance.BaseInstance) As Tuple(Of Integer, Integer)
        Dim objMesh = DirectCast(objInstance.Shape, N3DShape.IMeshAttributes)
        Return Tuple.Create(objMesh.VerticesCount, objMesh.PoligonsCount)
    End Function

    <Fact>
    Public Sub PlyMeshesImportWithTheirVerticesAndFacesAsciiAndBinary()
        Dim strAscii As String = TempFile("square.ply")
        ' Faces "3 0 1 2" and "4 0 1 2 3": 3 polygons are expected, one for the triangle and two
        ' for the quad.
        WritePly(strAscii, "ascii", Sub(w) w.Write(System.Text.Encoding.ASCII.GetBytes("0 0 0" & vbLf & "1 0 0" & vbLf & "1 1 0" & vbLf & "0 1 0" & vbLf & "3 0 1 2" & vbLf & "4 0 1 2 3" & vbLf)))
        Dim strBinary As String = TempFile("square-binary.ply")
        WritePly(strBinary, "binary_little_endian", Sub(w)
                                                         ' The leading 0.0F makes the array Single, so every
                                                         ' value goes out as a 4-byte float; BinaryWriter
                                                         ' writes little-endian, matching the header.
                                                         For Each sValue In {0.0F, 0, 0, 1, 0, 0, 1, 1, 0, 0, 1, 0}
                                                             w.Write(sValue)
                                                         Next
                                                         ' Each face is one byte for the count, then Int32
                                                         ' indices, as "list uchar int" declares.
                                                         w.Write(CByte(3)) : w.Write(0) : w.Write(1) : w.Write(2)
                                                         w.Write(CByte(4)) : w.Write(0) : w.Write(1) : w.Write(2) : w.Write(3)
                                                     End Sub)
        Assert.Equal(Tuple.Create(4, 3), Counts(New N3DInstance.N3DObject.ImportPLY(strAscii)))
        Assert.Equal(Tuple.Create(4, 3), Counts(New N3DInstance.N3DObject.ImportPLY(strBinary)))
    End Sub

    <Fact>
    Public Sub PtsAndNo2FilesImportWithTheirPatchesAndPolygons()
        Dim strPts As String = TempFile("patch.pts")
        ' Sixteen points on a 4 by 4 grid, x = i Mod 4 and y = i \ 4, with z alternating 0 and 1;
        ' read 4 to a row they give 16 vertices and 3 by 3 cells of two triangles each, 18
        ' polygons.
        File.WriteAllLines(strPts, Enumerable.Range(0, 16).Select(Function(i) (i Mod 4) & " " & (i \ 4) & " " & (i Mod 2)))
        Assert.Equal(Tuple.Create(4 * 4, 3 * 3 * 2), Counts(New N3DInstance.N3DObject.ImportNurbs(strPts, 4)))

        Dim strNo2 As String = TempFile("square.NO2")
        ' The square of the PLY test, a triangle and a quad, wrapped in the OBJECTS, OBJECT,
        ' VERTEX and POLIGON tags.
        File.WriteAllLines(strNo2, {"<OBJECTS>", "<OBJECT>", "<VERTEX>", "V 0 0 0", "V 1 0 0", "V 1 1 0", "V 0 1 0", "</VERTEX>",
                                    "<POLIGON>", "P3 0 1 2", "P4 0 1 2 3", "</POLIGON>", "</OBJECT>", "</OBJECTS>"})
        Assert.Equal(Tuple.Create(4, 3), Counts(New N3DInstance.N3DObject.ImportCompatibility(strNo2)))
        ' The same vertex and polygon lines without any tags must make the import throw.
        File.WriteAllLines(strNo2, {"V 0 0 0", "P3 0 1 2"})
        Assert.ThrowsAny(Of Exception)(Function() New N3DInstance.N3DObject.ImportCompatibility(strNo2))
    End Sub

    <Fact>
    Public Sub UndoAndRedoStepThroughInstanceCameraAndMaterialEdits()
        Dim t As New TestScene()
        ' Cleared after the scene is built, so the undos below start from the three edits made
        ' after it, undone last first.
        g_UndoManager.Clear()
        Dim pStart As Point3D = t.Cube.Rotation
        t.Cube.Rotation = New Point3D(10, 20, 30)
        t.Camera.Zoom = 60
        t.Scene.Materials.Add(New N3DMaterial.Phong, "Phong")

        g_UndoManager.Undo()
        Assert.False(t.Scene.Materials.Contains("Phong"))
        g_UndoManager.Undo()
        ' 45 is taken as the zoom the camera had before it was set to 60.
        Assert.Equal(45.0F, t.Camera.Zoom)
        g_UndoManager.Undo()
        Assert.Equal(pStart, t.Cube.Rotation)

        ' Redo reapplies the edit undone most recently, the rotation.
        g_UndoManager.Redo()
        Assert.Equal(New Point3D(10, 20, 30), t.Cube.Rotation)
    End Sub

    ''' <summary>
    ''' Shows the dialog and lets its list of types fill.
    ''' </summary>
    Private Shared Function Libraries(ByVal objDialog As N3DElementDialog) As List(Of String)
        objDialog.Show()
        Pump()
        ' Each item of the dialog's lvwLibraries list is a full type name.
        Return DirectCast(Member(objDialog, "lvwLibraries"), ListView).Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
    End Function

    ''' <summary>
    ''' Picks the item in the shown dialog and presses OK.
    ''' </summary>
    Private Shared Function Choose(ByVal objDialog As N3DElementDialog, ByVal strItem As String) As N3DElement.BaseElement
        Dim objList = DirectCast(Member(objDialog, "lvwLibraries"), ListView)
        Dim objItem = objList.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = strItem)
        objItem.Selected = True
        DirectCast(Member(objDialog, "cmdOk"), Button).PerformClick()
        objDialog.Dispose()
        Return objDialog.ReturnElement
    End Function

    <Fact>
    Public Sub TheElementDialogListsTheDerivedTypesAndReturnsTheOneChosen()
        ' Types derived from Surface are listed: Phong and Glass must appear, Simple must not.
        Dim objDialog As New N3DElementDialog("Material", GetType(N3DMaterial.Surface), GetType(N3DMaterial.Surface), Nothing, False)
        Dim colTypes = Libraries(objDialog)
        Assert.Contains("N3Dv1.N3DMaterial.Phong", colTypes)
        Assert.Contains("N3Dv1.N3DMaterial.Glass", colTypes)
        Assert.DoesNotContain("N3Dv1.N3DMaterial.Simple", colTypes)
        Assert.IsType(Of N3DMaterial.Glass)(Choose(objDialog, "N3Dv1.N3DMaterial.Glass"))
    End Sub

    <Fact>
    Public Sub TheNodeDialogOffersTheNodesThatFitTheMapAndReturnsTheirOutput()
        Dim objMap = New N3DMaterial.Phong().ColorMap
        ' The last argument is the type of the map's input connection, and the nodes offered are
        ' those whose output fits it, so RayPoint is absent.
        Dim objDialog As New N3DNode.N3DNodeDialog("Shader", GetType(N3DNode.BaseNode), Nothing, objMap.InConnection.GetType)
        Dim colTypes = Libraries(objDialog)
        Assert.Contains("N3Dv1.N3DNode.SingleToColor", colTypes)
        Assert.DoesNotContain("N3Dv1.N3DNode.RayPoint", colTypes)
        Dim objOutput = Choose(objDialog, "N3Dv1.N3DShader.SurfaceNoise3D")
        ' The result is an output connection of the map's input type, and its Node is the chosen
        ' shader.
        Assert.IsType(objMap.InConnection.GetType, objOutput)
        Assert.IsType(Of N3DShader.SurfaceNoise3D)(DirectCast(objOutput, N3DNode.N3DConnection.BaseConnection).Node)
    End Sub

    ''' <summary>
    ''' What a PropertyGrid hands an editor: the object whose property is edited, and the service
    ''' that shows the editor's dialog.
    ''' </summary>
    Private Class EditorContext
        Implements ComponentModel.ITypeDescriptorContext, Design.IWindowsFormsEditorService
        Public Sub New(ByVal objInstance As Object)
            Instance = objInstance
        End Sub
        Public ReadOnly Property Instance As Object Implements ComponentModel.ITypeDescriptorContext.Instance
        Public ReadOnly Property Container As ComponentModel.IContainer Implements ComponentModel.ITypeDescriptorContext.Container
        Public ReadOnly Property PropertyDescriptor As ComponentModel.PropertyDescriptor Implements ComponentModel.ITypeDescriptorContext.PropertyDescriptor
        Public Function OnComponentChanging() As Boolean Implements ComponentModel.ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Sub OnComponentChanged() Implements ComponentModel.ITypeDescriptorContext.OnComponentChanged
        End Sub
        ''' <summary>
        ''' Every service request is answered with this object, so an editor asking for
        ''' IWindowsFormsEditorService gets it.
        ''' </summary>
        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Me
        End Function
        Public Sub CloseDropDown() Implements Design.IWindowsFormsEditorService.CloseDropDown
        End Sub
        Public Sub DropDownControl(ByVal control As Control) Implements Design.IWindowsFormsEditorService.DropDownControl
        End Sub
        ''' <summary>
        ''' Modal, so EditValue does not return until the dialog closes.
        ''' </summary>
        Public Function ShowDialog(ByVal dialog As Form) As DialogResult Implements Design.IWindowsFormsEditorService.ShowDialog
            Return dialog.ShowDialog()
        End Function
    End Class

    <Fact>
    Public Sub CancelInTheShapeAndShaderBrowsersKeepsTheValue()
        ' A Windows Forms timer still ticks inside a modal dialog's message loop; every 100 ms it
        ' clicks cmdKO on each open element dialog, closing it as a cancel.
        Dim objTimer As New Timer With {.Interval = 100}
        AddHandler objTimer.Tick, Sub()
                                      ' ToList copies the open forms first, as clicking closes
                                      ' forms and changes OpenForms.
                                      For Each objDialog In Application.OpenForms.OfType(Of N3DElementDialog).ToList
                                          DirectCast(Member(objDialog, "cmdKO"), Button).PerformClick()
                                      Next
                                  End Sub
        objTimer.Start()
        Dim objCube = New Primitive().Cube()
        ' After Cancel the shape editor must return the very shape it was given.
        Assert.Same(objCube.Shape, New N3DShape.ShapeEditor().EditValue(New EditorContext(objCube), New EditorContext(objCube), objCube.Shape))
        Dim objMap = New N3DMaterial.Phong().ColorMap
        objMap.InConnectionLinked = New N3DShader.SurfaceNoise3D().Out_Color
        ' Likewise the connection editor returns the same linked connection after Cancel.
        Assert.Same(objMap.InConnectionLinked, New N3DNode.N3DConnection.ConnectionEditor().EditValue(New EditorContext(objMap), New EditorContext(objMap), objMap.InConnectionLinked))
        objTimer.Dispose()
    End Sub

End Class
