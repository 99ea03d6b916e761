Imports N3Dv1

''' <summary>
''' An example host of the GalroFen controls: the viewer, the scene tree, the material list and the
''' shader tree over a small scene, a PropertyGrid showing what is selected, and a combo choosing
''' the gizmo that attaches to the selected object.
''' </summary>
Module Program
    ''' <summary>
    ''' EnableVisualStyles has to run before any form or control is created, so it comes ahead of
    ''' the New ExampleForm that Application.Run shows.
    ''' </summary>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New ExampleForm)
    End Sub
End Module

Public Class ExampleForm
    Inherits Form

    ''' <summary>
    ''' The one scene behind the viewer, the scene tree, the material list and Attach; the handlers
    ''' read its selection and its Editors.
    ''' </summary>
    Private ReadOnly m_Scene As New Scene
    Private WithEvents m_Viewer As New GalroFen.N3DViewer With {.Dock = DockStyle.Fill}
    Private WithEvents m_SceneTree As New GalroFen.N3DTree.SceneTree With {.Dock = DockStyle.Fill}
    Private WithEvents m_MaterialList As New GalroFen.N3DList.MaterialList With {.Dock = DockStyle.Fill, .View = View.List}
    Private WithEvents m_ShaderTree As New GalroFen.MIDAVOTree.ShaderTree With {.Dock = DockStyle.Fill}
    Private WithEvents m_Grid As New PropertyGrid With {.Dock = DockStyle.Right, .Width = 240}
    Private WithEvents m_GizmoChoice As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Because the field is WithEvents, every assignment moves the onAction handler of Redraw to
    ''' the new gizmo, and setting it to Nothing unhooks the old one.
    ''' </summary>
    Private WithEvents m_Gizmo As N3DEditing.N3DAction

    Public Sub New()
        Text = "N3D controls"
        ClientSize = New Size(960, 600)

        Dim objPrimitive As New Primitive
        Dim objMaterial As New N3DMaterial.Phong
        m_Scene.Materials.Add(objMaterial, "Phong")
        m_Scene.Materials.Add(New N3DMaterial.Glass, "Glass")
        m_Scene.Objects.Add(objPrimitive.Cube(), "Cube").Position = New Point3D(-2500, 0, -14000)
        m_Scene.Objects.Add(objPrimitive.Sphere(24), "Sphere").Position = New Point3D(2500, 0, -14000)
        ' Only the sphere is given a material here, so Glass is used by no object and shows only
        ' in the material list and its shader tree.
        m_Scene.Objects("Sphere").Material = objMaterial
        m_Scene.Lights.Add(New N3DInstance.Light, "Light").Position = New Point3D(0, 4000, -4000)
        ' A camera in view, for the Zoom gizmo: select it in the scene tree, drag the gizmo's cube,
        ' and choose it on the viewer's options panel to see its view.
        m_Scene.Cameras.Add(New N3DInstance.Camera With {.Name = "Side"}, "Side").Position = New Point3D(-4800, -1500, -12000)
        m_Scene.Cameras("Side").Rotation = New Point3D(0, 60, 0)

        Dim objLeft As New TableLayoutPanel With {.Dock = DockStyle.Left, .Width = 220, .RowCount = 3}
        For i As Integer = 1 To 3
            objLeft.RowStyles.Add(New RowStyle(SizeType.Percent, 33))
        Next
        objLeft.Controls.AddRange({m_SceneTree, m_MaterialList, m_ShaderTree})
        ' Docking runs from the last control added to the first, so m_GizmoChoice takes the full
        ' top strip, objLeft and m_Grid take the left and right edges below it, and m_Viewer,
        ' added first, fills what is left.
        Controls.AddRange({m_Viewer, m_Grid, objLeft, m_GizmoChoice})
        m_GizmoChoice.Items.AddRange({"RotationXY", "Quaternion", "TranslationXY", "Zoom", "Selection"})
        ' Index 0 gives Attach a first choice of RotationXY, and a DropDownList cannot be cleared
        ' by the user, so SelectedItem always holds one of the five names.
        m_GizmoChoice.SelectedIndex = 0

        ' The viewer renders through the camera named "Camera", not through "Side".
        m_Viewer.Camera = DirectCast(m_Scene.Cameras("Camera"), N3DInstance.BaseCamera)
        m_Viewer.HitTest = True
        m_SceneTree.BuildByScene(m_Scene)
        m_MaterialList.BuildByMaterials(m_Scene.Materials)
        m_Viewer.Render()
    End Sub

    ''' <summary>
    ''' The chosen gizmo follows the object selected in the scene; Zoom follows a selected camera.
    ''' </summary>
    Private Sub Attach(ByVal objInstance As N3DInstance.BaseInstance)
        ' The viewer raises onSelection on every click, so the gizmo or box of the last one goes.
        m_Scene.Editors.Remove("Gizmo")
        m_Gizmo = Nothing
        ' A Nothing selection fails both TypeOf tests, so the last gizmo is only removed. An
        ' object with Zoom chosen matches no Case and gets no gizmo.
        If TypeOf objInstance Is N3DInstance.BaseCamera AndAlso m_GizmoChoice.SelectedItem = "Zoom" Then
            m_Gizmo = New N3DEditing.N3DZoom
        ElseIf TypeOf objInstance Is N3DInstance.Object Then
            Select Case m_GizmoChoice.SelectedItem
                Case "RotationXY" : m_Gizmo = New N3DEditing.N3DRotationXY
                Case "Quaternion" : m_Gizmo = New N3DEditing.N3DQuaternion
                Case "TranslationXY" : m_Gizmo = New N3DEditing.N3DTranslationXY
                ' The selection box is not kept in m_Gizmo, so it gets no mouse actions and no
                ' rescaling; its "Gizmo" key still lets the next Attach remove it.
                Case "Selection" : m_Scene.Editors.Add(New N3DEditing.N3DSelection With {.InstanceLinked = objInstance}, "Gizmo")
            End Select
        End If
        If m_Gizmo IsNot Nothing Then
            m_Gizmo.InstanceLinked = objInstance
            m_Scene.Editors.Add(m_Gizmo, "Gizmo")
            m_Gizmo.RescaleToScreen(m_Viewer.Camera)
        End If
        ' Rendering even when nothing was attached makes a removed gizmo disappear from the
        ' picture.
        m_Viewer.Render()
    End Sub

    Private Sub m_SceneTree_SelectChanged(ByVal sender As Object, ByVal e As GalroFen.N3DTree.SceneTree.SceneTreeMouseClickEventArgs) Handles m_SceneTree.SelectChanged
        m_Grid.SelectedObject = e.SelectionObject
        ' Only instances go to the scene's selection, which m_Viewer_onSelection reads back;
        ' materials and shader nodes reach only the grid.
        If TypeOf e.SelectionObject Is N3DInstance.BaseInstance Then m_Scene.AllInstances.SelectedItem = CType(e.SelectionObject, N3DInstance.BaseInstance)
    End Sub

    Private Sub m_MaterialList_SelectChanged(ByVal sender As Object, ByVal e As GalroFen.N3DList.MaterialList.MaterialListMouseClickEventArgs) Handles m_MaterialList.SelectChanged
        m_Grid.SelectedObject = e.SelectionObject
        ' A click that selects nothing leaves the shader tree on the last material shown.
        If e.SelectionObject IsNot Nothing Then m_ShaderTree.BuildByMaterial(CType(e.SelectionObject, N3DMaterial.BaseMaterial))
    End Sub

    Private Sub m_ShaderTree_SelectChanged(ByVal sender As Object, ByVal e As GalroFen.MIDAVOTree.ShaderTree.ShaderTreeMouseClickEventArgs) Handles m_ShaderTree.SelectChanged
        m_Grid.SelectedObject = e.SelectionObject
    End Sub

    Private Sub m_Viewer_onSelection() Handles m_Viewer.onSelection
        Dim objSelected As N3DInstance.BaseInstance = m_Scene.AllInstances.SelectedItem
        m_Grid.SelectedObject = objSelected
        Attach(objSelected)
    End Sub

    Private Sub m_Viewer_InstanceSelected(ByVal sender As Object, ByVal Instance As N3DInstance.BaseInstance, ByVal e As MouseEventArgs) Handles m_Viewer.InstanceSelected
        ' A press on a selected instance starts the gizmo's drag with the current camera, and each
        ' later move goes to m_Gizmo.Action.
        If m_Gizmo IsNot Nothing Then m_Gizmo.StartAction(e, m_Viewer.Camera)
    End Sub

    Private Sub m_Viewer_InstanceSelectedMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Viewer.InstanceSelectedMove
        If m_Gizmo IsNot Nothing Then m_Gizmo.Action(e)
    End Sub

    ''' <summary>
    ''' The grid is refreshed too, so values changed by dragging a gizmo or by the viewer show at
    ''' once.
    ''' </summary>
    Private Sub Redraw() Handles m_Gizmo.onAction, m_Viewer.SceneChanged, m_Grid.PropertyValueChanged
        m_Viewer.Render()
        m_Grid.Refresh()
    End Sub
End Class
