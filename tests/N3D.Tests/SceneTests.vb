Imports N3Dv1
Imports Xunit

''' <summary>
''' Checks primitive mesh counts, transformation copying, IK chain membership and object removal on
''' a Scene.
''' </summary>
Public Class SceneTests

    <Fact>
    Public Sub EachPrimitiveGivesTheCountsItsArgumentsImply()
        Dim objScene As New Scene()
        Dim objPrimitive As New Primitive()
        ' Each tuple holds an object with its expected vertex and polygon counts. For example,
        ' Sphere(16) expects 1 + 7·16 + 1 = 114 vertices and 16 + 192 + 16 = 224 polygons.
        ' GeoSphere(16, Icosa) expects 10·4^8 + 2 = 655362 vertices and 20·4^8 = 1310720 polygons.
        Dim arExpected = {Tuple.Create(objPrimitive.Cube(), 8, 12),
                          Tuple.Create(objPrimitive.Sphere(16), 1 + 7 * 16 + 1, 16 + 6 * 16 * 2 + 16),
                          Tuple.Create(objPrimitive.Torus(8), 8 * 8, 8 * 8 * 2),
                          Tuple.Create(objPrimitive.Cone(8), 8 + 2, 8 * 2),
                          Tuple.Create(objPrimitive.Cylinder(8), 8 * 2 + 2, 8 * 4),
                          Tuple.Create(objPrimitive.Disc(8), 8 + 1, 8),
                          Tuple.Create(objPrimitive.GeoSphere(2, Primitive.N3DGeoType.Geo_Icosa), 42, 20 * 4),
                          Tuple.Create(Of N3DInstance.Object, Integer, Integer)(New N3DInstance.N3DObject.Sphere(3), 1 + 4 + 1, 4 + 4),
                          Tuple.Create(Of N3DInstance.Object, Integer, Integer)(New N3DInstance.N3DObject.GeoSphere(16, N3DShape.Primitive.GeoSphere.GeoEnum.Icosa), 10 * 4 ^ 8 + 2, 20 * 4 ^ 8)}
        For Each Expected In arExpected
            ' Each object is added to the scene before its Shape is cast to Mesh and counted.
            objScene.Objects.Add(Expected.Item1)
            Dim objMesh = DirectCast(Expected.Item1.Shape, N3DShape.Mesh)
            Assert.Equal(Expected.Item2, objMesh.VerticesCount)
            Assert.Equal(Expected.Item3, objMesh.PoligonsCount)
        Next

        Dim objPerfect = objPrimitive.SpherePerfect()
        objScene.Objects.Add(objPerfect)
        ' SpherePerfect's shape is a Path, so its vertex count of 1 + 15·32 + 1 = 482 is read from
        ' the Mesh it provides for scanline drawing.
        Assert.Equal(1 + 15 * 32 + 1, DirectCast(DirectCast(objPerfect.Shape, N3DShape.Path).ShapeScanLine, N3DShape.Mesh).VerticesCount)
        Dim objPlane = objPrimitive.PlaneNurbs(4)
        objScene.Objects.Add(objPlane)
        ' The nine table objects plus the perfect sphere and the NURBS plane make 11.
        Assert.Equal(11, objScene.Objects.Count)
    End Sub

    <Fact>
    Public Sub CopyingATransformationCopiesTheRotationThatIsShownAndSaved()
        Dim t As New TestScene()
        Dim objCopy = New Primitive().Cube()
        t.Scene.Objects.Add(objCopy, "Copy")
        objCopy.CopyTransformation(t.Cube)
        Assert.Equal(t.Cube.Rotation, objCopy.Rotation)
    End Sub

    <Fact>
    Public Sub AClearedIKChainNoLongerHoldsOrSolvesItsMembers()
        Dim t As New TestScene()
        Dim objRoot As N3DInstance.BaseInstance = t.Cube
        Dim objLink As N3DInstance.BaseInstance = New Primitive().Cube()
        t.Scene.Objects.Add(CType(objLink, N3DInstance.Object), "Link")
        objLink.Father = objRoot
        Dim objIK As New N3DConstraint.Instances.IK
        objIK.Add(objRoot)
        objIK.Add(objLink)
        objLink.Scale = New Point3D(2, 2, 2)
        ' While both instances are in the IK chain, setting the link's scale must leave it at (1,
        ' 1, 1).
        Assert.Equal(New Point3D(1, 1, 1), objLink.Scale)

        ' After Clear, the root is moved and the same scale is set again, and this time it must
        ' stick.
        objIK.Clear()
        objRoot.Position = New Point3D(0, 0, -9000)
        objLink.Scale = New Point3D(2, 2, 2)
        Assert.Equal(New Point3D(2, 2, 2), objLink.Scale)
    End Sub

    <Fact>
    Public Sub RemovingAnObjectTakesItOutOfObjectsAndAllInstances()
        Dim objScene As New Scene()
        Dim objCube = New Primitive().Cube()
        objScene.Objects.Add(objCube, "Cube")
        Dim iAll As Integer = objScene.AllInstances.Count

        ' Removing by name must drop the cube from both Objects and AllInstances, and AllInstances
        ' shrinks by exactly one.
        objScene.Objects.Remove("Cube")

        Assert.Equal(0, objScene.Objects.Count)
        Assert.Equal(iAll - 1, objScene.AllInstances.Count)
        Assert.False(objScene.AllInstances.Contains(objCube))
    End Sub

End Class
