' Exposes a mesh whose rendering, ray hits and polygon counts come from a collection of child
' instances rather than from its own polygons. FromMesh copies another mesh's geometry, and
' SetShapeInstancing then places one small child of a given shape at each copied vertex. Gouraud
' and Phong render each child through its own shape, after rebuilding the child's transform chain
' from the hosting instance. Precalc transforms every child, runs its precalculation and reports
' progress through onPrecalcRaytracing. When the parameters ask for it, Precalc also builds an
' octree, which Get_IntersectRay then uses to pick candidate children.
Namespace N3DShape
''' <summary>
''' Thrown by MeshInstance.AddInstance when the shape already has one instance.
''' </summary>
Public Class NoInstancingException
    Inherits ApplicationException


    Public Sub New()
        MyBase.New("The Shape doesn't support instancing")
    End Sub
End Class

Public Class MeshInstance
    Inherits Mesh

#Region " Private Property "
    ''' <summary>
    ''' Child instances that are drawn and intersected in place of this mesh's own polygons. The
    ''' collection is created without a parent and is given one on each scan-line render.
    ''' </summary>
    Private WithEvents m_colInstance As N3DInstance.BaseInstances
#End Region

#Region " Private Variable "
    ''' <summary>
    ''' Spatial index over the children's transformed bounding boxes. CreateOctree builds it during
    ''' Precalc, and Get_IntersectRay uses it only when RT_Parameters.Octree is set.
    ''' </summary>
    Private m_OcTree As N3DOctree.OcTreeScene
#End Region

#Region " Public Event "

    ''' <summary>
    ''' Raised during Precalc with the whole-number percentage of children processed, and only when
    ''' that number rises.
    ''' </summary>
    Public Event onPrecalcRaytracing(ByRef Percentage As Integer)
#End Region

#Region " Constructor "
    Public Sub New()
        Call modNow3D.Initialize()

        Call Initialize()
    End Sub
    ''' <summary>
    ''' Creates the child collection on first use and empties it afterwards, so Clear and
    ''' SetShapeInstancing keep the same collection object and its WithEvents wiring.
    ''' </summary>
    Private Sub Initialize()
        Try
            If m_colInstance Is Nothing Then
                m_colInstance = New N3DInstance.Children(Nothing)
            Else
                m_colInstance.Clear()
            End If

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the base mesh data first, then the children.
    ''' </summary>
    Public Overrides Overloads Sub Clear()
        Try
            MyBase.Clear()

            Call Initialize()

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Releases the child collection and the octree only when disposing is True; the base class is
    ''' disposed in every case.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If m_colInstance Is Nothing = False Then
                    Call m_colInstance.Dispose()
                    m_colInstance = Nothing
                End If

                If m_OcTree Is Nothing = False Then
                    Call m_OcTree.Dispose()
                End If
            End If
        End If

        MyBase.Dispose(disposing)

        m_Disposed = True
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' Sums polygons over children whose shape implements IMeshAttributes; other children add
    ''' nothing, and an empty collection gives 0. Two children sharing one 12-polygon shape give 24.
    ''' </summary>
    Public Overrides ReadOnly Property PoligonsCount() As Integer
        Get
            Dim Objet As N3DInstance.Object
            Dim Count As Integer = 0


            For Each Objet In m_colInstance
                If TypeOf Objet.Shape Is IMeshAttributes Then
                    Count += CType(Objet.Shape, IMeshAttributes).PoligonsCount
                End If
            Next

            Return Count
        End Get
    End Property
    ''' <summary>
    ''' Same sum as PoligonsCount, taken over the children's vertex counts.
    ''' </summary>
    Public Overrides ReadOnly Property VerticesCount() As Integer
        Get
            Dim Objet As N3DInstance.Object
            Dim Count As Integer = 0


            For Each Objet In m_colInstance
                If TypeOf Objet.Shape Is IMeshAttributes Then
                    Count += CType(Objet.Shape, IMeshAttributes).VerticesCount
                End If
            Next

            Return Count
        End Get
    End Property

#End Region

#Region " Private Function "
    ''' <summary>
    ''' Matches the TypeFilter delegate signature used by Type.FindInterfaces and compares type and
    ''' criteria by their ToString text, so a Type criterion matches a type with the same full name.
    ''' </summary>
    Private Function CheckInterfaceFilter(ByVal typeObj As System.Type, ByVal criteriaObj As Object) As Boolean
        If typeObj.ToString = criteriaObj.ToString Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region " Public Function "
    ''' <summary>
    ''' Takes over another mesh's geometry. The vertex, normal and triangle arrays are cloned with
    ''' Array.Clone, while the quad array and m_Poly3EdgeUsed are assigned as returned. Vertex and
    ''' polygon counts are stored as last indices, so a source with 8 vertices gives m_VerticesCount
    ''' 7, which is the loop bound used by SetShapeInstancing.
    ''' </summary>
    Public Sub FromMesh(ByVal v_Mesh As Mesh)
        m_N3DVerticesNative = CType(v_Mesh.GetArrayVerticesNative.Clone(), Point3D())
        m_N3DNormalsNative = CType(v_Mesh.GetArrayNormalsNative.Clone(), Point3D())
        m_N3DNormalsSmoothNative = CType(v_Mesh.GetArrayNormalsSmoothNative.Clone(), Point3D())
        m_N3DPoligons = CType(v_Mesh.GetArrayPoly3Edge.Clone(), Poly3Edge())
        m_BoundNative = v_Mesh.BoundNative
        m_N3DPolyQuadratics = v_Mesh.GetArrayPoly4Edge()
        m_Poly3EdgeUsed = v_Mesh.GetArrayPoly3EdgeUsed

        m_Poly3EdgeCount = v_Mesh.Poly3EdgeCount
        m_Poly4EdgeCount = v_Mesh.Poly4EdgeCount

        m_VerticesCount = v_Mesh.VerticesCount - 1
        m_PoligonCount = v_Mesh.PoligonsCount - 1

        m_bFinishComputed = True
    End Sub
    ''' <summary>
    ''' Replaces all children with one instance of v_Shape per vertex, looping 0 To m_VerticesCount,
    ''' so FromMesh or another filler of the vertex array must run first. Each child is scaled to
    ''' 0.05 on every axis, placed at its vertex's native position and given a random color.
    ''' </summary>
    Public Sub SetShapeInstancing(ByVal v_Shape As BaseShape)
        Call Initialize()

        Dim Objet As N3DInstance.Object
        Dim I As Integer
        Dim ColorNew As Color

        For I = 0 To m_VerticesCount
            Objet = New N3DInstance.Object

            ' Rnd returns values in [0, 1), so each channel falls between 0 and 255.
            ColorNew = Color.FromArgb(CInt(Rnd() * 255), CInt(Rnd() * 255), CInt(Rnd() * 255))

            Objet.Color = N3DColor.ColorF.BuildByColor(ColorNew)
            Objet.Shape = v_Shape
            Objet.Scale = New Point3D(0.05!, 0.05!, 0.05!)
            Objet.Position = m_N3DVerticesNative(I)

            Call m_colInstance.Add(Objet, "")
        Next
    End Sub
    ''' <summary>
    ''' Assigns the same material object to every existing child; children added later are not
    ''' affected.
    ''' </summary>
    Public Sub SetMaterialInstances(ByVal v_Marterial As N3DMaterial.BaseMaterial)
        Dim Objet As N3DInstance.Object

        For Each Objet In m_colInstance
            Objet.Material = v_Marterial
        Next
    End Sub
#End Region

#Region " Scan Line "
    Private Enum enumScanLine
        Gouraud = 1
        Phong = 2
    End Enum
    ''' <summary>
    ''' Shared body of Gouraud and Phong. It sets the collection's Parent to
    ''' objInstance.Parent.Parent, which must exist. Then, for each child, it rebuilds the transform
    ''' chain from the host, transforms the child by the camera and lets the child's own shape shade
    ''' it.
    ''' </summary>
    Private Sub ScanLine(ByVal v_ScanLine As enumScanLine, ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort _
                          , ByRef colLights As N3DInstance.Light())
        m_colInstance.Parent = objInstance.Parent.Parent

        For Each CurrentInstance As N3DInstance.BaseInstance In m_colInstance
            ' Runs before Transform, so the camera transform is computed after the chain has been
            ' refreshed from the host's current one.
            Call Update_TransformationList(CurrentInstance, objInstance)

            Call CurrentInstance.Transform(objCamera)

            Select Case v_ScanLine
                Case enumScanLine.Gouraud
                    Call CurrentInstance.Shape.Gouraud(CurrentInstance, objCamera, objViewPort, colLights)
                Case enumScanLine.Phong
                    Call CurrentInstance.Shape.Phong(CurrentInstance, objCamera, objViewPort, colLights)
            End Select
        Next
    End Sub
    Public Overrides Sub Gouraud(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights As N3DInstance.Light())
        Call ScanLine(enumScanLine.Gouraud, objInstance, objCamera, objViewPort, colLights)
    End Sub
    Public Overrides Sub Phong(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights As N3DInstance.Light())
        Call ScanLine(enumScanLine.Phong, objInstance, objCamera, objViewPort, colLights)
    End Sub
#End Region

#Region " WireFrame "

    Public Overrides Sub WireFrame(ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
        Call MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
    End Sub

#End Region

#Region " Instancing "

    ''' <summary>
    ''' When m_InstanceCount already equals 1, the call throws NoInstancingException instead of
    ''' adding an instance.
    ''' </summary>
    Friend Overrides Function AddInstance() As Integer
        If m_InstanceCount = 1 Then
            Throw New NoInstancingException
        End If

        Return MyBase.AddInstance()
    End Function

#End Region

#Region " HitTest "
    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As N3DInstance.BaseInstance, ByRef objCamera As N3DInstance.BaseCamera) As Single
        Return MyBase.HitTest(X, Y, objInstance, objCamera)
    End Function
#End Region


    Public Overrides Sub FinishCompute()
        MyBase.FinishCompute()

    End Sub

    ''' <summary>
    ''' Returns the nearest hit among the children, tagged with the child that was hit. A distance
    ''' of 1e14 marks no hit: the result starts at that value, and a child's result is kept only if
    ''' it is below both 1e14 and the best so far. For child hits at 5 and 3 plus a miss, the result
    ''' is the hit at 3. With no hits, the point keeps distance 1e14 and its Instance is not set
    ''' here.
    ''' </summary>
    Public Overrides Function Get_IntersectRay(ByVal objInstance As N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
        Dim Intersection As New IntersectionPoint
        Dim TempIntersection As New IntersectionPoint
        Dim MyObject As N3DInstance.Object
        Dim colCandidates As List(Of N3DInstance.BaseInstance)

        Intersection.Distance = 100000000000000.0!

        ' The octree path needs a prior Precalc with Octree enabled, because m_OcTree is only
        ' created there. Only the children returned by traversing from the ray's origin O along D
        ' are tested.
        If RTParameters.Octree Then
            colCandidates = m_OcTree.Traversal(v_RTRay.O, v_RTRay.D)

            For Each MyObject In colCandidates
                TempIntersection = MyObject.Shape.Get_IntersectRay(MyObject, v_RTRay, RTParameters)
                If TempIntersection.Distance < Intersection.Distance And TempIntersection.Distance < 100000000000000.0! Then
                    Intersection = TempIntersection
                    Intersection.Instance = MyObject
                End If
            Next
        Else
            ' Without the octree, every child is tested.
            For Each MyObject In m_colInstance
                TempIntersection = MyObject.Shape.Get_IntersectRay(MyObject, v_RTRay, RTParameters)

                If TempIntersection.Distance < Intersection.Distance And TempIntersection.Distance < 100000000000000.0! Then
                    Intersection = TempIntersection
                    Intersection.Instance = MyObject
                End If
            Next
        End If

        Return Intersection
    End Function

#Region " Precalc Ray Tracing "


    ''' <summary>
    ''' For children whose shape type is exactly Mesh (subclasses such as MeshInstance fail
    ''' GetType.Equals), transforms every native vertex by the child's TransformMatrix into a box.
    ''' Increment is then passed 0.5% of the largest transformed size: a size of (2, 4, 1) gives 4 *
    ''' 0.005 = 0.02. N3DPrecalc.Mesh.Precalc builds the same box.
    ''' </summary>
    Private Sub PrecalTransformedBox()
        Dim objInstance As N3DInstance.BaseInstance
        Dim Box As BoundingBox
        Dim J As Integer
        Dim JMax As Integer
        Dim Radius As Single
        Dim Mat As Matrix4
        Dim Pt() As Point3D

        For Each objInstance In Me.m_colInstance
            With objInstance
                If .Shape.GetType.Equals(GetType(Mesh)) Then

                    If .TransformedSize.X > .TransformedSize.Y Then
                        If .TransformedSize.X > .TransformedSize.Z Then
                            Radius = .TransformedSize.X
                        Else
                            Radius = CSng(.TransformedSize.Z)
                        End If
                    ElseIf .TransformedSize.Y > .TransformedSize.Z Then
                        Radius = CSng(.TransformedSize.Y)
                    Else
                        Radius = CSng(.TransformedSize.Z)
                    End If

                    Mat = objInstance.TransformMatrix
                    Box = BoundingBox.Default

                    Pt = CType(.Shape, Mesh).GetArrayVerticesNative
                    JMax = Pt.Length - 1


                    ' An empty vertex array leaves the box at BoundingBox.Default before padding.
                    If JMax > -1 Then
                        For J = 0 To JMax
                            Box.AddPoint(Mat.VertexMultiply(Pt(J)))
                        Next
                    End If

                    Box.Increment(Radius * 0.005!)

                    Call objInstance.Set_TransformedBoundBox(Box)
                End If

            End With
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the octree from scratch. It disposes any previous tree, applies the depth and
    ''' minimum-elements limits from RTParameters, and sizes the root to enclose both corners of
    ''' every child's transformed box. It then inserts each child with its box and optimizes. The
    ''' method relies on each child's TransformedBoundBox being current, which the Precalc loop sets
    ''' up before calling it.
    ''' </summary>
    Private Sub CreateOctree(ByVal objCamera As N3DInstance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters)
        Dim CurrentInstance As N3DInstance.BaseInstance
        Dim TotalBoundBox As BoundingBox

        If Not m_OcTree Is Nothing Then
            m_OcTree.Dispose()
        End If

        m_OcTree = New N3DOctree.OcTreeScene

        m_OcTree.MaxDepth = RTParameters.Octree_Scene_Depth
        m_OcTree.MinFindElements = RTParameters.Octree_Scene_MinFoundElements

        TotalBoundBox = BoundingBox.Default

        For Each CurrentInstance In m_colInstance
            With CurrentInstance
                TotalBoundBox.AddPoint(.TransformedBoundBox.XMax, .TransformedBoundBox.YMax, .TransformedBoundBox.ZMax)
                TotalBoundBox.AddPoint(.TransformedBoundBox.XMin, .TransformedBoundBox.YMin, .TransformedBoundBox.ZMin)
            End With

        Next

        m_OcTree.ResetRoot(TotalBoundBox)

        For Each CurrentInstance In Me.m_colInstance
            With CurrentInstance
                m_OcTree.Add(CurrentInstance, CurrentInstance.TransformedBoundBox)
            End With
        Next

        m_OcTree.Optimize()
    End Sub
    ''' <summary>
    ''' Precalculates every child for ray tracing in a fixed order: rebuild its transform chain from
    ''' CurrentInstance, transform it by the ray-tracing camera, then run its PrecalcShape. The
    ''' shown precalc classes store the child's transformed bounding box at that step, and children
    ''' without a PrecalcShape keep whatever box they had. The octree is built only after the loop,
    ''' once all boxes are set.
    ''' </summary>
    Friend Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As N3DInstance.BaseInstance)
        Dim Count As Integer
        Dim Found As Integer
        Dim FoundPercentage As Integer

        Count = m_colInstance.Count
        Found = 0
        FoundPercentage = 0

        For Each CurInstance As N3DInstance.BaseInstance In m_colInstance
            Call Update_TransformationList(CurInstance, CurrentInstance)

            With CurInstance
                Call .Transform(RTParameters.ViewPort.Camera)

                If Not .PrecalcShape Is Nothing Then
                    Call .PrecalcShape.Precalc(RTParameters)
                End If
            End With

            Found += 1

            ' Progress is raised only when the rounded percentage rises, so 3 children fire the
            ' event with 33, 67 and 100. An empty collection skips the loop, so there is no
            ' division by zero.
            If CInt(Found / Count * 100.0R) > FoundPercentage Then
                FoundPercentage = CInt(Found / Count * 100.0R)

                RaiseEvent onPrecalcRaytracing(FoundPercentage)
            End If
        Next

        If RTParameters.Octree Then
            Call CreateOctree(RTParameters.ViewPort.Camera, RTParameters)
        End If
    End Sub
    ''' <summary>
    ''' Builds the child's transform chain as the father's chain with the child's own list appended
    ''' last. A father with 2 entries gives a 3-entry chain with the child's list at index 2. ReDim
    ''' Preserve allocates a new array, so the array returned by the father keeps its length.
    ''' </summary>
    Private Sub Update_TransformationList(ByRef objInstance As N3DInstance.BaseInstance, ByRef objInstanceFather As N3DInstance.BaseInstance)
        Dim TL() As TrasformList

        TL = objInstanceFather.Get_TrasformItem

        ReDim Preserve TL(TL.Length)

        TL(TL.Length - 1) = objInstance.get_TransformList

        objInstance.Refresh_Trasform(TL)

    End Sub
#End Region

End Class
End Namespace
