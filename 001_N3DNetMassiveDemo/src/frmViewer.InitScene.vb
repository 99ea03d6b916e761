Imports N3Dv1

Partial Public Class frmViewer

    ''' <summary>
    ''' Builds the scene that the form reads: the four materials of cmbMaterial (PhongNoise takes its
    ''' colour from m_FilterNoise through m_NodeSingleToColor), a light, the model Objects(1), a
    ''' NURBS surface, and the heavy model Objects(2) that RENDER raytraces: a torus of 390728
    ''' polygons on each of the 4096 points of the model's surface at detail 64, 1.6 billion polygons
    ''' in all, hidden until then. The viewer shows the scene's camera and passes on mouse picks.
    ''' </summary>
    Private Sub InitScene()
        m_Scene = New Scene()
        m_RTParam = m_Scene.RTParameters

        m_Scene.Materials.Add(New N3DMaterial.Phong, "Phong")
        m_Scene.Materials.Add(New N3DMaterial.Ashikhmin, "Ashikhmin")
        m_Scene.Materials.Add(New N3DMaterial.BlinnOrenNayar, "BlinnOrenNayar")
        Dim objPhongNoise As N3DMaterial.BaseMaterial = m_Scene.Materials.Add(New N3DMaterial.Phong, "PhongNoise")
        m_NodeSingleToColor.In_Single.LinkedConnection = m_FilterNoise.OutConnections("OutSingle")
        objPhongNoise.ColorMap.InConnection.LinkedConnection = m_NodeSingleToColor.Out_Color

        m_Scene.Lights.Add(New N3DInstance.Light, "Light").Position = New Point3D(0, 6000, 0)

        Dim objPrimitive As New Primitive()
        Dim objModel As N3DInstance.BaseInstance = m_Scene.Objects.Add(objPrimitive.PlaneNurbs(64), "Model")
        objModel.Position = New Point3D(0, 0, -8000)
        objModel.Rotation = New Point3D(300, 0, 0)

        m_ShapeMeshInstance = New N3DShape.MeshInstance
        m_ShapeMeshInstance.FromMesh(DirectCast(objModel.Shape, N3DShape.Nurbs).Mesh)
        m_ShapeMeshInstance.SetShapeInstancing(objPrimitive.TorusMesh(442, 442, 500, 250))
        m_ShapeMeshInstance.SetMaterialInstances(m_Scene.Materials("Phong"))
        Dim objMassive As N3DInstance.BaseInstance = m_Scene.Objects.Add(New N3DInstance.Object, "Massive")
        objMassive.Shape = m_ShapeMeshInstance
        objMassive.Position = objModel.Position
        objMassive.Visible = False
        objMassive.CanRender = False

        N3DViewer1.Camera = CType(m_Scene.Cameras("Camera"), N3DInstance.BaseCamera)
        N3DViewer1.HitTest = True

        cmbDefinition_SelectedIndexChanged(cmbDefinition, EventArgs.Empty)
        cmbMaterial_SelectedIndexChanged(cmbMaterial, EventArgs.Empty)
    End Sub

End Class
