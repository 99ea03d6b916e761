Imports System.Reflection
Imports N3Dv1
Imports Xunit

''' <summary>
''' The controls of 002 hosted on a shown form, over a scene as a program builds one.
''' </summary>
Public Class ControlTests

    ''' <summary>
    ''' Finds the non-public instance method of that name whose one parameter has exactly the
    ''' runtime type of the arguments, searching base classes too, and calls it as if the event had
    ''' come from Windows; when no such overload exists, GetMethod gives Nothing and the call
    ''' throws.
    ''' </summary>
    Private Shared Sub Raise(ByVal objControl As Control, ByVal strMethod As String, ByVal objArgs As EventArgs)
        objControl.GetType.GetMethod(strMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {objArgs.GetType}, Nothing).Invoke(objControl, {objArgs})
    End Sub

    ''' <summary>
    ''' Docks the control to fill a 360 by 280 client area, shows the form and handles pending
    ''' messages once, so handles and layout exist before sizes or pixels are read; disposing the
    ''' returned form disposes the control with it.
    ''' </summary>
    Private Shared Function Host(ByVal objControl As Control) As Form
        Dim objForm As New Form With {.ClientSize = New Size(360, 280)}
        objControl.Dock = DockStyle.Fill
        objForm.Controls.Add(objControl)
        objForm.Show()
        Application.DoEvents()
        Return objForm
    End Function

    Private Shared Function Image(ByVal objViewer As GalroFen.N3DViewer) As Bitmap
        Return DirectCast(objViewer.ViewPort.Image, Bitmap)
    End Function

    <Fact>
    Public Sub TheViewerDrawsItsCameraAndItsPictureChangesWithTheRenderType()
        Dim t As New TestScene()
        Dim objViewer As New GalroFen.N3DViewer
        Using Host(objViewer)
            objViewer.Camera = t.Camera
            objViewer.RenderType = GalroFen.N3DViewer.Type_RenderType.Wireframe
            ' Integer division picks the middle pixel of the viewport, rounding down for odd
            ' sizes, and the same pixel is read after each switch.
            Dim p As Point = New Point(objViewer.ViewPort.Width \ 2, objViewer.ViewPort.Height \ 2)
            Dim cWire As Color = Image(objViewer).GetPixel(p.X, p.Y)
            ' No paint is pumped after the switch, so setting RenderType must redraw the image at
            ' once: white under Wireframe, another colour under PixelShade.
            objViewer.RenderType = GalroFen.N3DViewer.Type_RenderType.PixelShade
            Dim cShaded As Color = Image(objViewer).GetPixel(p.X, p.Y)
            Assert.Equal(Color.White.ToArgb, cWire.ToArgb)
            Assert.NotEqual(Color.White.ToArgb, cShaded.ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub DraggingAPickedInstanceInTheViewerRaisesSelectedMoveAndStop()
        Dim t As New TestScene()
        Dim objViewer As New GalroFen.N3DViewer
        Using Host(objViewer)
            objViewer.Camera = t.Camera
            objViewer.HitTest = True
            objViewer.RenderType = GalroFen.N3DViewer.Type_RenderType.VertexShade
            Dim colEvents As New List(Of String)
            ' Every handler appends to one list, so the list keeps the order in which the events
            ' were raised.
            AddHandler objViewer.InstanceSelected, Sub(s, i, e) colEvents.Add("selected " & i.Name)
            AddHandler objViewer.InstanceSelectedMove, Sub(s, e) colEvents.Add("move " & e.X)
            AddHandler objViewer.InstanceSelectedStop, Sub(s) colEvents.Add("stop")
            ' Mouse input goes to the single PictureBox inside the viewer, at the cube's projected
            ' centre rounded by CInt.
            Dim objPicture As Control = objViewer.Controls.OfType(Of PictureBox).Single
            Dim p As PointF2D = t.Cube.get_PerspectiveCenter()
            Dim x As Integer = CInt(p.pX), y As Integer = CInt(p.pY)

            Raise(objPicture, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
            ' A 5 pixel move with the left button still down; the move event must report the new
            ' X, x + 5.
            Raise(objPicture, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, x + 5, y, 0))
            Raise(objPicture, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, x + 5, y, 0))

            ' Just the first three events are compared, so anything raised after the stop goes
            ' unchecked.
            Assert.Equal({"selected Cube", "move " & x + 5, "stop"}, colEvents.Take(3))
        End Using
    End Sub

    <Fact>
    Public Sub KeysReachTheViewerOnceAndTheFormsShortcutsFromInsideIt()
        Dim objViewer As New GalroFen.N3DViewer
        Dim objMenu As New MenuStrip
        Dim objSave As New ToolStripMenuItem("Save") With {.ShortcutKeys = Keys.Control Or Keys.S}
        objMenu.Items.Add(objSave)
        Using objForm = Host(objViewer)
            objForm.Controls.Add(objMenu)
            Dim iKeyUps As Integer = 0, bSaved As Boolean = False
            AddHandler objViewer.KeyUp, Sub(s, e) iKeyUps += 1
            AddHandler objSave.Click, Sub(s, e) bSaved = True
            ' Raised on the form, not the viewer, yet it must reach the viewer's KeyUp exactly
            ' once.
            Raise(objForm, "OnKeyUp", New KeyEventArgs(Keys.A))
            Assert.Equal(1, iKeyUps)

            ' &H100 is the Windows WM_KEYDOWN message; WParam holds the S key alone, while keyData
            ' below carries Ctrl+S.
            Dim objKey As New Message With {.Msg = &H100, .HWnd = objViewer.Handle, .WParam = New IntPtr(Keys.S)}
            ' Looked up on Control, but reflection dispatches the virtual call on the viewer's
            ' runtime type; the Save item's Click firing shows the shortcut reached the form's
            ' menu from inside the viewer.
            GetType(Control).GetMethod("ProcessCmdKey", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(objViewer, {objKey, Keys.Control Or Keys.S})
            Assert.True(bSaved)
        End Using
    End Sub

    <Fact>
    Public Sub ClearingTheViewerInDirectXModeShowsItsPictureAgain()
        Dim t As New TestScene()
        Dim objViewer As New GalroFen.N3DViewer
        Using Host(objViewer)
            objViewer.Camera = t.Camera
            objViewer.DirectX = True
            Dim objPicture As Control = objViewer.Controls.OfType(Of PictureBox).Single
            ' DirectX mode hides the picture box, and Clear must show it again.
            Assert.False(objPicture.Visible)

            objViewer.Clear()
            Assert.True(objPicture.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub TheSceneTreeHoldsANodeForEachInstanceAndReportsTheOneSelected()
        Dim t As New TestScene()
        t.Light.CanFireEventsMouse = True
        Dim objTree As New GalroFen.N3DTree.SceneTree
        Using Host(objTree)
            objTree.BuildByScene(t.Scene)
            Dim objRoot As TreeNode = objTree.Nodes(0)
            ' The root has three children in this order: Objects, Lights, Cameras.
            Assert.Equal({"Objects", "Lights", "Cameras"}, objRoot.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
            Dim objCubeNode As TreeNode = objRoot.Nodes(0).Nodes(0)
            Assert.Equal("Cube", objCubeNode.Text)
            Assert.Equal(1, objRoot.Nodes(1).Nodes.Count)
            Assert.Equal("Camera", objRoot.Nodes(2).Nodes(0).Text)

            Dim objSelected As Object = Nothing
            AddHandler objTree.SelectChanged, Sub(s, e) objSelected = e.SelectionObject
            ' A left click on the cube's node must hand back the very Cube instance through
            ' SelectChanged.
            Raise(objTree, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(objCubeNode, MouseButtons.Left, 1, 0, 0))
            Assert.Same(t.Cube, objSelected)

            t.Scene.Objects.Add(New Primitive().Sphere(8), "Sphere")
            objTree.ReBuild()
            ' Two nodes under Objects, the Cube and the Sphere added after the first build, so
            ' ReBuild rereads the scene the tree was built from.
            Assert.Equal(2, objTree.Nodes(0).Nodes(0).Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheMaterialListListsTheMaterialsAndReportsTheOneSelected()
        Dim t As New TestScene()
        Dim objPhong As New N3DMaterial.Phong()
        t.Scene.Materials.Add(objPhong, "Phong")
        t.Scene.Materials.Add(New N3DMaterial.Glass(), "Glass")
        Dim objList As New GalroFen.N3DList.MaterialList
        Using Host(objList)
            objList.BuildByMaterials(t.Scene.Materials)
            ' The list must show just the two materials added here.
            Assert.Equal(2, objList.Items.Count)

            Dim objSelected As Object = Nothing
            AddHandler objList.SelectChanged, Sub(s, e) objSelected = e.SelectionObject
            ' The mouse-up that follows the selection is what raises SelectChanged, carrying the
            ' Phong instance itself.
            objList.SelectMaterialByTag("Phong")
            Raise(objList, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            Assert.Same(objPhong, objSelected)
        End Using
    End Sub

    <Fact>
    Public Sub TheShaderTreeListsAMaterialsMapsAndTogglesTheirLabels()
        Dim objPhong As New N3DMaterial.Phong()
        Dim objShaderTree As New GalroFen.MIDAVOTree.ShaderTree
        Using Host(objShaderTree)
            objShaderTree.BuildByMaterial(objPhong)
            Dim objTree As TreeView = objShaderTree.Controls.OfType(Of TreeView).Single
            Assert.Equal(objPhong.Maps.Count, objTree.Nodes.Count)
            Dim strBefore As String = objTree.Nodes(0).Text

            Dim objSelected As Object = Nothing
            AddHandler objShaderTree.SelectChanged, Sub(s, e) objSelected = e.SelectionObject
            Raise(objTree, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(objTree.Nodes(0), MouseButtons.Left, 1, 0, 0))
            ' The first node stands for Maps(1), so the maps are counted from index 1.
            Assert.Same(objPhong.Maps(1), objSelected)

            Dim objStrip As ToolStrip = objShaderTree.Controls.OfType(Of ToolStrip).Single
            ' The first tool strip button toggles the labels, so the first node's text must
            ' change.
            objStrip.Items(0).PerformClick()
            Assert.NotEqual(strBefore, objTree.Nodes(0).Text)
        End Using
    End Sub

End Class
