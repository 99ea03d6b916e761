'*************************************************************************************************
'*  Class : Mesh
'*  Nome File : Mesh.vb
'*  Creato : 01/11/2009
'*  Aggiornato : 01/11/2009
'*
'*  Descrizione :
'*  Questa classe rappresenta l'oggetto geometrico poligonale.
'*
'*************************************************************************************************

Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.ComponentModel.Design

Namespace N3DShape

''' <summary>
''' Holds a triangle mesh in object space and draws it, picks it and intersects rays with it.
''' Vertices and faces are appended through the Add_ methods; each quad is split into two triangles,
''' and each face gets its normal when it is added. FinishCompute trims the arrays, which grow by
''' doubling, and lays out three smooth normals per triangle; Get_Surface, FacetNormals,
''' SetSmoothPoligonNormals and InvertNormal fill or flip them. Every draw or pick entry point
''' copies camera, instance and viewport state into shared fields, then sends each face through the
''' same transform, cull and scan-line helpers. Precalc builds the plane equations, face boxes and
''' octree that Get_IntersectRay reads.
''' </summary>
Public Class Mesh
    Inherits N3DShape.BaseShape
    Implements IMeshAttributes

    ''' <summary>
    ''' Plane A*x + B*y + C*z + D = 0 of one triangle in object space, filled by PrecalcArray.
    ''' ParticularCase names the axis dropped when Get_IntersectRay projects the triangle to 2D: 1
    ''' drops X, 2 drops Y, 0 drops Z.
    ''' </summary>
    Structure PlaneEquation
        Public A, B, C, D As Single
        Public ParticularCase As Short
    End Structure

    ''' <summary>
    ''' Three indexes into m_N3DVerticesNative. The order A, B, C sets the direction of the face
    ''' normal from Refresh_Poligon and which smooth-normal slot each corner uses.
    ''' </summary>
    Public Structure Poly3Edge
        Public IVA, IVB, IVC As Integer
    End Structure

    ''' <summary>
    ''' Quad as given to Add_Poligon4Edge: its four vertex indexes plus IPA and IPB, the indexes in
    ''' m_N3DPoligons of its two triangles (A,B,C) and (C,D,A).
    ''' </summary>
    Public Structure Poly4Edge
        'vertici 4 edge
        Public IVA, IVB, IVC, IVD As Integer
        'poligoni 4 edge
        Public IPA, IPB As Integer
    End Structure

    ''' <summary>
    ''' Object-space vertices. Like the other growable arrays here, it is enlarged to twice the new
    ''' index when full, so it holds spare zeroed entries until FinishCompute trims it to
    ''' m_VerticesCount + 1.
    ''' </summary>
    Protected m_N3DVerticesNative() As Point3D 'vertici dell'oggetto
    ''' <summary>
    ''' One face normal per entry of m_N3DPoligons, at the same index. Refresh_Poligon computes it
    ''' with length 100, or zero for a degenerate triangle.
    ''' </summary>
    Protected m_N3DNormalsNative() As Point3D 'normali dell'oggetto
    ''' <summary>
    ''' Three blocks of m_PoligonCount + 1 normals each. Corner A of face P is at P, corner B at
    ''' m_PoligonCount + 1 + P, and corner C at 2 * (m_PoligonCount + 1) + P. With 10 faces, face 4
    ''' uses slots 4, 14 and 24. Only FinishCompute sizes this array.
    ''' </summary>
    Protected m_N3DNormalsSmoothNative() As Point3D 'normali dell'oggetto smoothing
    ''' <summary>
    ''' Every triangle, both those added directly and the two halves of each quad; the render and
    ''' ray-tracing loops walk this whole array.
    ''' </summary>
    Protected m_N3DPoligons() As Poly3Edge
    Protected m_N3DPolyQuadratics() As Poly4Edge
    ''' <summary>
    ''' For each triangle added with Add_Poligon, its index in m_N3DPoligons. Quad halves are not
    ''' listed, so HitTest and WireFrame can reach triangles here and quads through
    ''' m_N3DPolyQuadratics without visiting a quad's halves twice. Adding a triangle, then a quad,
    ''' then a triangle gives faces 0 to 3 and this array {0, 3}.
    ''' </summary>
    Protected m_Poly3EdgeUsed() As Integer 'tiene conto se il numero poligoni corrisponde al numero vertici
    ''' <summary>
    ''' These counters hold the last used index and start at -1 for empty; the public count
    ''' properties add 1.
    ''' </summary>
    Protected m_Poly4EdgeCount As Integer
    'statistiche
    Protected m_PoligonCount As Integer 'contatore poligoni
    Protected m_VerticesCount As Integer 'contatore vertici
    Protected m_Poly3EdgeCount As Integer

    'ray tracing properties
    Dim m_PlaneEquations() As PlaneEquation
    ''' <summary>
    ''' Per-face object-space boxes, widened slightly, that Get_IntersectRay uses to reject rays and
    ''' hit points before the exact triangle test.
    ''' </summary>
    Dim m_BoundingPoligons() As BoundingBox
    ''' <summary>
    ''' Every face index from 0 to m_PoligonCount; it is the candidate list for ray tests when the
    ''' octree is off.
    ''' </summary>
    Private m_PolyListID As List(Of Integer)
    ''' <summary>
    ''' Toggled by InvertNormal. Gouraud2 reads it to reverse, for front-facing triangles, the
    ''' vertex order it sends to an external engine.
    ''' </summary>
    Dim m_NormalsInverted As Boolean 'true = le normali sono invertite
    ''' <summary>
    ''' Index of the triangle whose data currently sits in the P3 scratch arrays, or -1 for none.
    ''' The lazy transform helpers compare against it to skip repeated work. The render entry points
    ''' reset it because some helpers leave these arrays without smooth normals.
    ''' </summary>
    Dim m_P3Transformed As Integer
    ''' <summary>
    ''' Same as m_P3Transformed, for quads and the P4 scratch arrays.
    ''' </summary>
    Dim m_P4Transformed As Integer
    ''' <summary>
    ''' Scratch arrays that the transform and projection helpers write and the visibility tests and
    ''' rasterizers read. Their contents belong to the face processed last, so the calls for one
    ''' face must run in order before the next face starts.
    ''' </summary>
    Dim m_arNormalSmoothTransformation(2) As Point3D
    Dim m_arP3NormalTransformation As Point3D
    Dim m_arP4NormalTransformation(1) As Point3D
    Dim m_arP3VectorsTransformation(2) As Point3D
    Dim m_arP4VectorsTransformation(3) As Point3D
    Dim m_arP3VectorsPerspective(2) As Point2D
    Dim m_arP4VectorsPerspective(3) As Point2D
    ''' <summary>
    ''' Instance matrices copied at the start of each draw or pick. Vertices go through the first;
    ''' face normals and smooth normals go through the second.
    ''' </summary>
    Dim m_TransformMatrix As Matrix4
    Dim m_NormalTransformMatrix As Matrix4
    ''' <summary>
    ''' Rebuilt from the instance color on each WireFrame or HitTest call; the previous pen is
    ''' disposed first.
    ''' </summary>
    Dim m_WireFramePen As Pen
    'octree
    Dim m_OcTree As N3DOctree.OcTreeMesh
    ''' <summary>
    ''' Set by every change to geometry. Precalc rebuilds the octree and plane data only when this
    ''' is set or the ray-tracing parameters differ from the last rebuild.
    ''' </summary>
    Dim m_bRefreshPrecalc As Boolean
    Dim m_CanRenderBackFace As Boolean ' stabilisce se renderizzare le facce orientate
    ' verso la camera, oppure no
    Dim m_TestZBuffer As Boolean

    ''' <summary>
    ''' 2 raised to the camera exposure, and 1 over the camera gamma; colors are multiplied by the
    ''' first and raised to the power of the second. Exposure 1 and gamma 2 give 2 and 0.5; exposure
    ''' 0 gives 1, and the multiply is then skipped.
    ''' </summary>
    Dim m_ExposurePrecalc As Single
    Dim m_GammaPrecalc As Single

    ' Definizioni Precalcolo
    Dim m_Camera_HideBehindShapes As Boolean
    Dim m_Camera_TypeCamera As N3DInstance.Camera.N3DCameraType
    ''' <summary>
    ''' Passed with each wireframe coordinate to NumberInRange before the point goes into a
    ''' GraphicsPath.
    ''' </summary>
    Private Const cstMaxClippingRange As Integer = 100000000
    Public Const cstLessZNumber As Integer = 40
    Private Structure type_ScanFlat
        Dim X1, X2 As Integer
    End Structure
    Private Structure type_ScanGouraud
        Dim X1, X2 As Integer
        Dim C1, C2 As Single
    End Structure
    ''' <summary>
    ''' Per-row data for the Gouraud rasterizer: left and right X, with the RGB color at each end.
    ''' </summary>
    Private Structure type_ScanGouraud2
        Dim X1, X2 As Integer
        Dim CR1, CR2 As Single
        Dim CG1, CG2 As Single
        Dim CB1, CB2 As Single
    End Structure
    ''' <summary>
    ''' Per-row data for the Phong rasterizer: left and right X, with the interpolated camera-space
    ''' normal and position at each end. set_Values1 writes the left end and set_Values2 the right
    ''' end.
    ''' </summary>
    Private Structure type_ScanPhong
        Dim X1, X2 As Integer
        Dim N1X, N1Y, N1Z As Single
        Dim N2X, N2Y, N2Z As Single
        Dim P1X, P1Y, P1Z As Single
        Dim P2X, P2Y, P2Z As Single
        Sub set_Values1(ByVal v_X1 As Integer, ByVal v_N1X As Single, ByVal v_N1Y As Single, ByVal v_N1Z As Single, _
                        ByVal v_P1X As Single, ByVal v_P1Y As Single, ByVal v_P1Z As Single)
            X1 = v_X1
            N1X = v_N1X
            N1Y = v_N1Y
            N1Z = v_N1Z
            P1X = v_P1X
            P1Y = v_P1Y
            P1Z = v_P1Z
        End Sub
        Sub set_Values2(ByVal v_X2 As Integer, ByVal v_N2X As Single, ByVal v_N2Y As Single, ByVal v_N2Z As Single, _
                        ByVal v_P2X As Single, ByVal v_P2Y As Single, ByVal v_P2Z As Single)
            X2 = v_X2
            N2X = v_N2X
            N2Y = v_N2Y
            N2Z = v_N2Z
            P2X = v_P2X
            P2Y = v_P2Y
            P2Z = v_P2Z
        End Sub
    End Structure
    Dim ScanFlat() As type_ScanFlat
    Dim ScanGouraud() As type_ScanGouraud
    ''' <summary>
    ''' One entry per screen row, from 0 to the inclusive clip bottom, reallocated by each render
    ''' entry point. ScanGouraud2 serves RenderPoly_Gouraud2, and ScanPhong serves the Phong path.
    ''' </summary>
    Dim ScanGouraud2() As type_ScanGouraud2
    Dim ScanPhong() As type_ScanPhong

    ''' <summary>
    ''' Copied from the viewport. The render entry points subtract 1 from Right and Down, so both
    ''' become the last drawable column and row.
    ''' </summary>
    Dim m_ClipArea As ClipArea
    ''' <summary>
    ''' Byte stride of one row in m_Buffer. The blue byte of a pixel is at X * 3 + m_XBuffer * Y,
    ''' with green and red after it.
    ''' </summary>
    Dim m_XBuffer As Integer
    Dim m_ScreenSize As Point2D
    Dim m_Buffer() As Byte
    ''' <summary>
    ''' Depth per pixel, at index Y * m_ScreenSize.X + X; in every depth test of this class the
    ''' larger value wins.
    ''' </summary>
    Dim m_ZBuffer() As Single
    ''' <summary>
    ''' Second depth buffer, taken from the viewport only by PhongTransparent; it holds the depth of
    ''' transparent pixels already drawn.
    ''' </summary>
    Dim m_ZBufferTransparent() As Single
    ''' <summary>
    ''' When false, the rasterizers update depth only and leave the color buffers alone.
    ''' </summary>
    Dim m_bColorBuffer As Boolean
    ''' <summary>
    ''' Screen offset added to projected points before they are rounded to integers.
    ''' </summary>
    Dim m_sOffSet2D As PointF2D

    'nuovi
    Dim m_RenderSession As New RenderSession
    ''' <summary>
    ''' When set, Gouraud2 packs triangles into the viewport's Gouraud2DTrianglesBuffer instead of
    ''' rasterizing them itself.
    ''' </summary>
    Dim m_bUseExternalEngine As Boolean

    ''' <summary>
    ''' Depth range of the triangles sent to the external engine; it is read from the viewport and
    ''' written back to it.
    ''' </summary>
    Dim m_MinZ As Single
    Dim m_MaxZ As Single
    ''' <summary>
    ''' When set, pixel colors go to the UInt16 ABuffer through ToABuffer with weight
    ''' m_sWeightABuffer instead of being written as bytes.
    ''' </summary>
    Dim m_ABufferAA As Boolean
    Dim m_ABuffer() As UInt16
    Dim m_sWeightABuffer As Single
    ''' <summary>
    ''' Turns an ABuffer channel back into a 0..1 color. 1.5259022E-05 times 65535, the UInt16
    ''' maximum, is about 1, and the result is divided by the weight.
    ''' </summary>
    Dim m_sTransparentWeightABuffer As Single

    '
    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' Resets the mesh to empty: one-slot arrays, counters at -1, front faces only, depth test on,
    ''' a fresh octree, and precalc marked stale. Clear depends on this running after the base
    ''' reset.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "Mesh"
            'riserva la memoria
            ReDim m_N3DVerticesNative(0)
            ReDim m_N3DNormalsNative(0)
            ReDim m_N3DNormalsSmoothNative(0)
            ReDim m_N3DPoligons(0)
            ReDim m_N3DPolyQuadratics(0)
            ReDim m_Poly3EdgeUsed(0)

            'ray tracing
            ReDim m_PlaneEquations(0)
            ReDim m_BoundingPoligons(0)
            m_PolyListID = New List(Of Integer)
            m_PolyListID.Clear()

            ' resetta i campi numero 
            'a 1 in quanto i dati sono memorizzati da 0 in poi
            m_PoligonCount = -1
            ' -1 means no entry. Each Add_ method increments a counter before writing, so the
            ' first item lands at index 0.
            m_VerticesCount = -1
            m_Poly4EdgeCount = -1
            m_Poly3EdgeCount = -1

            m_NormalsInverted = False

            m_CanRenderBackFace = False
            m_TestZBuffer = True

            'ricostruisce l'octree
            If Not m_OcTree Is Nothing Then
                ' An octree already exists when this runs from Clear; it is disposed before it is
                ' replaced.
                m_OcTree.Dispose()
            End If
            m_OcTree = New N3DOctree.OcTreeMesh
            m_bRefreshPrecalc = True

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Base state is reset first, then the local arrays, and GC.Collect runs last so the old arrays
    ''' can be reclaimed.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()

            GC.Collect()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ' Gestione del Dispose Interno
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' While m_InstanceCount is above 1, a call only decrements it and returns. The arrays,
        ' octree and ray-tracing data are released only when the count reaches 1.
        If m_InstanceCount > 1 Then m_InstanceCount -= 1 : Exit Sub
        If Not m_Disposed Then
            If disposing Then
                ' Libera le risorse attraverso Dispose()
                If Not m_N3DVerticesNative Is Nothing Then
                    m_N3DVerticesNative = Nothing
                End If
                If Not m_N3DNormalsNative Is Nothing Then
                    m_N3DNormalsNative = Nothing
                End If
                If Not m_N3DNormalsSmoothNative Is Nothing Then
                    m_N3DNormalsSmoothNative = Nothing
                End If
                If Not m_N3DPoligons Is Nothing Then
                    m_N3DPoligons = Nothing
                End If
                If Not m_N3DPolyQuadratics Is Nothing Then
                    m_N3DPolyQuadratics = Nothing
                End If
                If Not m_Poly3EdgeUsed Is Nothing Then
                    m_Poly3EdgeUsed = Nothing
                End If

                'octree
                If Not m_OcTree Is Nothing Then
                    m_OcTree.Dispose()
                End If

                'ray tracing
                If Not m_PlaneEquations Is Nothing Then
                    m_PlaneEquations = Nothing
                End If
                If Not m_BoundingPoligons Is Nothing Then
                    m_BoundingPoligons = Nothing
                End If
                If Not m_PolyListID Is Nothing Then
                    m_PolyListID.Clear()
                End If
            End If

            ' Libera le eventuali risorse non gestite 
            m_N3DVerticesNative = Nothing
            m_N3DNormalsNative = Nothing
            m_N3DNormalsSmoothNative = Nothing
            m_N3DPoligons = Nothing
            m_N3DPolyQuadratics = Nothing
            m_Poly3EdgeUsed = Nothing

            m_CameraRender = Nothing

            'ray tracing
            m_PlaneEquations = Nothing
            m_BoundingPoligons = Nothing
            m_PolyListID = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ' statistiche mesh
    Public Overridable ReadOnly Property PoligonsCount() As Integer Implements IMeshAttributes.PoligonsCount
        Get
            ' The stored counter is the last index, so -1 reports 0 faces.
            Return m_PoligonCount + 1
        End Get
    End Property

    Public Overridable ReadOnly Property VerticesCount() As Integer Implements IMeshAttributes.VerticesCount
        Get
            Return m_VerticesCount + 1
        End Get
    End Property

    ''' <summary>
    ''' When true, faces turned away from the camera are drawn instead of culled, and Gouraud2 marks
    ''' them with bColorFill.
    ''' </summary>
    Public Property CanRenderBackFace() As Boolean
        Get
            Return m_CanRenderBackFace
        End Get
        Set(ByVal value As Boolean)
            m_CanRenderBackFace = value
        End Set
    End Property

    Public ReadOnly Property NormalsInverted() As Boolean
        Get
            Return m_NormalsInverted
        End Get
    End Property

    ''' <summary>
    ''' When false, the Phong and scan-line paths draw every pixel and leave the depth buffers
    ''' unchanged. SetPixelToBuffer still compares depth but does not store it.
    ''' </summary>
    Public Property TestZBuffer() As Boolean
        Get
            Return m_TestZBuffer
        End Get
        Set(ByVal value As Boolean)
            m_TestZBuffer = value
        End Set
    End Property

    ' Ottiene l'OcTree
    Friend ReadOnly Property Octree() As N3DOctree.OcTreeMesh
        Get
            Return m_OcTree
        End Get
    End Property

    ' statistiche internal
    Friend ReadOnly Property Poly3EdgeCount() As Integer
        Get
            Return m_Poly3EdgeCount + 1
        End Get
    End Property

    Friend ReadOnly Property Poly4EdgeCount() As Integer
        Get
            Return m_Poly4EdgeCount + 1
        End Get
    End Property

    ' vertici e facce
    Public Sub Add_Vertex(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        ' Appends one vertex and doubles the array when it is full: the 2nd vertex grows 1 slot to
        ' 3, and the 4th grows 3 slots to 7. The object bounding box grows with the point.
        Try
            m_bRefreshPrecalc = True
            ' Clearing this makes the next FinishCompute trim the arrays again and rebuild every
            ' smooth normal as a plain face normal. Smoothing from Get_Surface or
            ' SetSmoothPoligonNormals must therefore be applied again after any addition.
            m_bFinishComputed = False

            m_VerticesCount += 1
            If m_VerticesCount > m_N3DVerticesNative.Length - 1 Then
                ReDim Preserve m_N3DVerticesNative(m_VerticesCount * 2)
            End If
            m_N3DVerticesNative(m_VerticesCount).set_Values(X, Y, Z)
            m_BoundNative.AddPoint(X, Y, Z)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads flat X, Y, Z triples. A length that is not a multiple of 3 reads past the end on the
    ''' last group; the vertices added before that stay, and the error is rethrown as N3DException.
    ''' </summary>
    Public Sub Add_Vertices(ByRef vVertices() As Single)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False

            For I As Integer = 0 To vVertices.Length - 1 Step 3
                Add_Vertex(vVertices(I), vVertices(I + 1), vVertices(I + 2))
            Next

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one triangle made of existing vertex indexes. The indexes are not checked here.
    ''' Refresh_Poligon computes the face normal at once, so the three vertices must already exist.
    ''' The face is also listed in m_Poly3EdgeUsed.
    ''' </summary>
    Public Sub Add_Poligon(ByVal IndexVA As Integer, ByVal IndexVB As Integer, ByVal IndexVC As Integer)
        Try
            Dim I As Integer

            m_bRefreshPrecalc = True
            m_bFinishComputed = False

            ' statistiche interne
            m_PoligonCount += 1
            m_Poly3EdgeCount += 1

            If m_Poly3EdgeCount > m_Poly3EdgeUsed.Length - 1 Then
                ReDim Preserve m_Poly3EdgeUsed(m_Poly3EdgeCount * 2)
            End If
            m_Poly3EdgeUsed(m_Poly3EdgeCount) = m_PoligonCount

            If m_PoligonCount > m_N3DPoligons.Length - 1 Then
                ReDim Preserve m_N3DPoligons(m_PoligonCount * 2)
            End If
            m_N3DPoligons(m_PoligonCount).IVA = IndexVA
            m_N3DPoligons(m_PoligonCount).IVB = IndexVB
            m_N3DPoligons(m_PoligonCount).IVC = IndexVC

            ' The normals array grows in step with the face array, so Refresh_Poligon can write at
            ' the same index.
            If m_PoligonCount > m_N3DNormalsNative.Length - 1 Then
                ReDim Preserve m_N3DNormalsNative(m_PoligonCount * 2)
            End If
            Me.Refresh_Poligon(m_PoligonCount)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a quad and splits it into triangles (A,B,C) and (C,D,A), which share the diagonal
    ''' A-C, because ray tests and the scan-line renderers work on triangles. For a planar quad
    ''' wound one way, both halves get normals in the same direction.
    ''' </summary>
    Public Sub Add_Poligon4Edge(ByVal IndexVA As Integer, ByVal IndexVB As Integer, ByVal IndexVC As Integer, ByVal IndexVD As Integer)
        Try
            m_bRefreshPrecalc = True
            m_bFinishComputed = False

            ' statistiche interne
            m_Poly4EdgeCount += 1

            If m_Poly4EdgeCount > m_N3DPolyQuadratics.Length - 1 Then
                'ridimensiona la coda
                ReDim Preserve m_N3DPolyQuadratics(m_Poly4EdgeCount * 2)
            End If
            ' IPA and IPB are set below to the next two face indexes, before the halves are
            ' appended. With 5 faces (m_PoligonCount = 4), the halves become faces 5 and 6.
            Dim index As Integer = m_Poly4EdgeCount

            'vertici
            m_N3DPolyQuadratics(index).IVA = IndexVA
            m_N3DPolyQuadratics(index).IVB = IndexVB
            m_N3DPolyQuadratics(index).IVC = IndexVC
            m_N3DPolyQuadratics(index).IVD = IndexVD
            'poligoni
            m_N3DPolyQuadratics(index).IPA = m_PoligonCount + 1
            m_N3DPolyQuadratics(index).IPB = m_PoligonCount + 2

            ' scomponiamo il poligono quadrangolare
            ' in quanto necessitiamo dell'intersezione del rayo con il poligono
            ' che è a 3 lati.
            'poligono N.1
            m_PoligonCount += 1
            ' These halves are not recorded in m_Poly3EdgeUsed; wireframe drawing and hit testing
            ' reach them through the quad entry.
            If m_PoligonCount > m_N3DPoligons.Length - 1 Then
                'ridimensiona la coda
                ReDim Preserve m_N3DPoligons(m_PoligonCount * 2)
            End If
            m_N3DPoligons(m_PoligonCount).IVA = IndexVA
            m_N3DPoligons(m_PoligonCount).IVB = IndexVB
            m_N3DPoligons(m_PoligonCount).IVC = IndexVC

            ' riserva la memoria
            If m_PoligonCount > m_N3DNormalsNative.Length - 1 Then
                ReDim Preserve m_N3DNormalsNative(m_PoligonCount * 2)
            End If
            Me.Refresh_Poligon(m_PoligonCount)

            'poligono N.2
            m_PoligonCount += 1
            If m_PoligonCount > m_N3DPoligons.Length - 1 Then
                'ridimensiona la coda
                ReDim Preserve m_N3DPoligons(m_PoligonCount * 2)
            End If
            m_N3DPoligons(m_PoligonCount).IVA = IndexVC
            m_N3DPoligons(m_PoligonCount).IVB = IndexVD
            m_N3DPoligons(m_PoligonCount).IVC = IndexVA

            ' riserva la memoria
            If m_PoligonCount > m_N3DNormalsNative.Length - 1 Then
                ReDim Preserve m_N3DNormalsNative(m_PoligonCount * 2)
            End If
            Me.Refresh_Poligon(m_PoligonCount)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    'VertexNumber = 0 definisce che ad
    'ogni facce e anteposto il numero dei vertici riguardanti la sua composizione
    'VertexNumber = 3 definisce che ogni poligono e' composto da 3 vertici [INDEX FORMAT]
    Public Sub Add_Poligons(ByRef vPoligons() As Integer, _
                               Optional ByRef VertexNumber As Integer = 0)
        Try
            Dim I As Integer
            Dim vertCount As Integer

            m_bRefreshPrecalc = True
            m_bFinishComputed = False

            ' VertexNumber is ByRef, so the normalized value is written back to the caller: values
            ' below 3 become 0 (counted list), and values above 4 become 4.
            If VertexNumber < 3 Then VertexNumber = 0
            If VertexNumber > 4 Then VertexNumber = 4

            If VertexNumber = 0 Then
                For I = 0 To vPoligons.Length - 1
                    vertCount = vPoligons(I)
                    If vertCount = 3 Then
                        Add_Poligon(vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3))

                    ElseIf vertCount = 4 Then
                        Add_Poligon4Edge(vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3), vPoligons(I + 4))
                    End If
                    I += vertCount
                Next I
            Else
                ' The fixed formats read groups of 3 or 4 indexes. A partial group at the end
                ' reads past the array and throws.
                If VertexNumber = 3 Then
                    'types triangolo
                    For I = 0 To vPoligons.Length - 1 Step 3
                        Add_Poligon(vPoligons(I), vPoligons(I + 1), vPoligons(I + 2))
                    Next
                ElseIf VertexNumber = 4 Then
                    'types quad
                    For I = 0 To vPoligons.Length - 1 Step 4
                        Add_Poligon4Edge(vPoligons(I), vPoligons(I + 1), vPoligons(I + 2), vPoligons(I + 3))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the largest camera-space Z among the triangles and quads whose projected screen box
    ''' contains pixel (X, Y). It returns Integer.MinValue when no face does or the ray misses the
    ''' object box. Larger Z counts as nearer, as in the depth buffers. Only each face's screen box
    ''' is compared, not its exact outline.
    ''' </summary>
    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, _
                                      ByRef objInstance As N3DInstance.BaseInstance, _
                                      ByRef objCamera As N3DInstance.BaseCamera) As Single

        ' With at most one vertex, the base class gives the answer.
        If m_VerticesCount <= 0 Then
            Return MyBase.HitTest(X, Y, objInstance, objCamera)
        End If

        Dim bVisible As Boolean
        Dim vDirection, vOrigin As Point3D
        Dim iX, iNX, iY, iNY, iZ, iNZ As Single
        Dim lI, lPolyIndex As Integer
        Dim ZMaxCur As Single = Integer.MinValue
        Dim B2DBound As BoundingBox2D

        ' The instance's camera-space transform must be current before its matrices are copied
        ' below.
        objInstance.Transform(objCamera)
        m_CameraRender = objCamera
        m_TransformMatrix = objInstance.TransformMatrix
        m_NormalTransformMatrix = objInstance.NormalTransformMatrix
        If Not m_WireFramePen Is Nothing Then m_WireFramePen.Dispose()
        m_WireFramePen = New Pen(objInstance.Color.ToColor(True))

        m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
        m_Camera_TypeCamera = m_CameraRender.CameraType

        m_Bound2D = BoundingBox.Default

        ' Clearing both cache markers keeps scratch data from an earlier call from being reused.
        m_P3Transformed = -1
        m_P4Transformed = -1

        ' The pick ray is built from the camera and then moved into object space, so it can be
        ' tested against the untransformed mesh bounding box.
        objCamera.RT_GetPerspectiveRay(X, Y, vDirection, vOrigin)

        vDirection.Normalize()

        vOrigin = objInstance.Get_OriginPoint(vOrigin)
        vDirection = objInstance.Get_OriginNormal(vDirection)

        ' The reciprocals of the direction feed the box slab test; a zero component leaves its
        ' reciprocal at 0.
        If vDirection.X <> 0 Then iX = 1 / vDirection.X
        If vDirection.Y <> 0 Then iY = 1 / vDirection.Y
        If vDirection.Z <> 0 Then iZ = 1 / vDirection.Z

        bVisible = m_BoundNative.RT_CheckAlignBox(vOrigin.X, vOrigin.Y, vOrigin.Z, _
                                                  iX, iY, iZ)
        If Not bVisible Then Return ZMaxCur

        m_P3Transformed = -1
        m_P4Transformed = -1

        'POLY3EDGE-------------------------------------------------------
        'tramsform
        For lI = 0 To m_Poly3EdgeUsed.Length - 1
            lPolyIndex = m_Poly3EdgeUsed(lI)
            ' Poly3EdgeCheckBehind returns True when the face is in front of the camera, and
            ' transforms it first unless it is already cached.
            If Not Poly3EdgeCheckBehind(lPolyIndex) Then Continue For

            ' Projecting the face also enlarges m_Bound2D with its screen points.
            Call Polygon3VectorsPerspective(lPolyIndex)

            B2DBound = BoundingBox2D.Default
            B2DBound.AddPoint(m_arP3VectorsPerspective(0))
            B2DBound.AddPoint(m_arP3VectorsPerspective(1))
            B2DBound.AddPoint(m_arP3VectorsPerspective(2))

            bVisible = True
            If X > B2DBound.XMax Then bVisible = False
            If X < B2DBound.XMin Then bVisible = False
            If Y > B2DBound.YMax Then bVisible = False
            If Y < B2DBound.YMin Then bVisible = False

            If bVisible Then
                If m_arP3VectorsTransformation(0).Z > ZMaxCur Then ZMaxCur = m_arP3VectorsTransformation(0).Z
                If m_arP3VectorsTransformation(1).Z > ZMaxCur Then ZMaxCur = m_arP3VectorsTransformation(1).Z
                If m_arP3VectorsTransformation(2).Z > ZMaxCur Then ZMaxCur = m_arP3VectorsTransformation(2).Z
            Else
                Continue For
            End If
        Next

        'POLY4EDGE-------------------------------------------------------
        For lI = 0 To m_N3DPolyQuadratics.Length - 1
            If Not Poly4EdgeCheckBehind(lI) Then Continue For

            Call Polygon4VectorsPerspective(lI)

            B2DBound = BoundingBox2D.Default
            B2DBound.AddPoint(m_arP4VectorsPerspective(0))
            B2DBound.AddPoint(m_arP4VectorsPerspective(1))
            B2DBound.AddPoint(m_arP4VectorsPerspective(2))
            B2DBound.AddPoint(m_arP4VectorsPerspective(3))

            bVisible = True
            If X > B2DBound.XMax Then bVisible = False
            If X < B2DBound.XMin Then bVisible = False
            If Y > B2DBound.YMax Then bVisible = False
            If Y < B2DBound.YMin Then bVisible = False

            If bVisible Then
                If m_arP4VectorsTransformation(0).Z > ZMaxCur Then ZMaxCur = m_arP4VectorsTransformation(0).Z
                If m_arP4VectorsTransformation(1).Z > ZMaxCur Then ZMaxCur = m_arP4VectorsTransformation(1).Z
                If m_arP4VectorsTransformation(2).Z > ZMaxCur Then ZMaxCur = m_arP4VectorsTransformation(2).Z
                If m_arP4VectorsTransformation(3).Z > ZMaxCur Then ZMaxCur = m_arP4VectorsTransformation(3).Z
            Else
                Continue For
            End If
        Next

        m_CameraRender = Nothing

        Return ZMaxCur
    End Function

    ' interpola le facce triangolari
    ' creando delle normali alla superfice
    Public Sub Get_Surface(ByVal HIIndex As Integer, Optional ByVal LOIndex As Integer = -1)
        ' Builds smooth normals for faces HIIndex to LOIndex; LOIndex -1 means the last face. Each
        ' vertex sums the normals of the faces in range that use it. The sum is normalized and
        ' scaled by 10000000, and each face's three corners receive their vertices' results. Faces
        ' in range then share normals at shared vertices, and faces outside the range keep theirs.
        Dim arInterpolatedNormal() As Point3D
        Dim iFacet As Integer

        'Nessun Coordinata
        If m_PoligonCount < 0 Or m_VerticesCount < 0 Then Exit Sub

        ' controlla se il trasformatore è stato runnato
        ' se non è cosi lo fa...
        FinishCompute()

        ' FinishCompute has already run, so the smooth-normal array has its three blocks sized
        ' from the final face count.
        ReDim arInterpolatedNormal(m_VerticesCount)
        If LOIndex = -1 Then LOIndex = m_PoligonCount

        ' prendiamo le normali facciali
        ' ci aggiungiamo il valore della normale
        For iFacet = HIIndex To LOIndex
            ' Every face normal has length 100, so each face counts equally whatever its area. A
            ' vertex shared by faces with normals (0,0,100) and (100,0,0) sums to (100,0,100) and
            ' becomes about (0.707,0,0.707) after normalizing.
            arInterpolatedNormal(m_N3DPoligons(iFacet).IVA) += m_N3DNormalsNative(iFacet)
            arInterpolatedNormal(m_N3DPoligons(iFacet).IVB) += m_N3DNormalsNative(iFacet)
            arInterpolatedNormal(m_N3DPoligons(iFacet).IVC) += m_N3DNormalsNative(iFacet)
        Next iFacet

        ' normalizza le normali
        For iFacet = 0 To m_VerticesCount
            arInterpolatedNormal(iFacet).Normalize()
            arInterpolatedNormal(iFacet).ScalarMultiply(10000000.0F)
        Next iFacet


        ' Corner slots follow the three-block layout of m_N3DNormalsSmoothNative.
        For iFacet = HIIndex To LOIndex
            'normali smoothing per ogni faccia
            m_N3DNormalsSmoothNative(iFacet) = arInterpolatedNormal(m_N3DPoligons(iFacet).IVA)
            m_N3DNormalsSmoothNative(m_PoligonCount + 1 + iFacet) = arInterpolatedNormal(m_N3DPoligons(iFacet).IVB)
            m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + iFacet) = arInterpolatedNormal(m_N3DPoligons(iFacet).IVC)
        Next iFacet

        ' libera la gstione
        arInterpolatedNormal = Nothing
    End Sub

    'ritorna le normali native senza la loro modificazione
    'ne per quanto riguarda lo smoothing ne per l'inversione delle direzioni
    Public Sub FacetNormals()
        ' Resets every smooth normal to its face normal, which gives flat shading. FinishCompute
        ' calls this after sizing the smooth array; the FinishCompute call inside then returns at
        ' once because its flag is already set.
        Dim I As Integer
        Dim J As Integer

        ' nessun vertice o nessuna faccia viene utilizzato
        If m_PoligonCount < 0 Or m_VerticesCount < 0 Then
            Exit Sub
        End If

        ' controlla se il trasformatore è stato runnato
        ' se non è cosi lo fa...
        FinishCompute()

        ' After FinishCompute, the face array length is m_PoligonCount + 1, so this loop covers
        ' each face exactly once.
        For I = 0 To m_N3DPoligons.Length - 1
            For J = 0 To 2
                m_N3DNormalsSmoothNative(J * (m_PoligonCount + 1) + I) = m_N3DNormalsNative(I)
            Next J
        Next I
    End Sub

    'queste normali vengono inserite manualmente dall'utente
    'per cui c'è una diretta implicazione d'uso se vengono calcolate in maniera
    'sbagliata
    Public Sub SetSmoothPoligonNormals(ByVal iPoly As Integer, ByVal NA As Point3D, ByVal NB As Point3D, ByVal NC As Point3D)
        ' Stores caller-given corner normals for face iPoly in the three-block layout. Nothing is
        ' normalized or checked. Any later addition followed by FinishCompute replaces them with
        ' face normals.
        Me.m_N3DNormalsSmoothNative(iPoly) = NA
        Me.m_N3DNormalsSmoothNative(m_PoligonCount + 1 + iPoly) = NB
        Me.m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + iPoly) = NC
    End Sub

    ' rtceslate l'oggetto nel punto relativo
    Public Overrides Sub Translate(ByVal ShiftValue As Point3D)
        ' Shifts every entry of the vertex array and the object box. Face normals need no update
        ' because a shift does not change them. Plane equations and the octree do change, so
        ' precalc is marked stale.
        For I As Integer = 0 To m_N3DVerticesNative.Length - 1
            m_N3DVerticesNative(I) += ShiftValue
        Next I

        ' visto che st muovendo l'oggetto
        ' anche il boundingbox si sposta quindi bisogna rtceslarlo
        ' di conseguenza
        m_BoundNative.Translate(ShiftValue)
        m_bRefreshPrecalc = True
        Me.Fire_UpdateEvent()
    End Sub

    'inverte le normali dell'oggetto
    Public Sub InvertNormal()
        ' Flips the sign of every face normal and of all three smooth normals of each face, and
        ' toggles m_NormalsInverted; calling it twice restores the originals. The smooth array
        ' must already be sized by FinishCompute. Precalc is not marked stale, so the plane
        ' equations keep their old sign.
        Dim I As Integer
        ' inverte il valore della normale
        ' visto che le setta al contrario le direzioni 
        ' per esempio se la faccia è vista in senso orario
        ' quando ci girano intorno diventa anti-orario e viceversa.
        ' entro il limite di before culling si obbliga il modello
        ' a mostrare comunque le facce nascoste, usato ad esmpio
        ' su oggetti trasparenti come vetri, dove in effetti le normali
        ' sono rivolte dalla parte opposta.
        m_NormalsInverted = Not m_NormalsInverted

        ' inverte il segno delle normali smoothing / facciale

        For I = 0 To m_PoligonCount
            m_N3DNormalsNative(I) = -m_N3DNormalsNative(I)
            m_N3DNormalsSmoothNative(I) = -m_N3DNormalsSmoothNative(I)
            m_N3DNormalsSmoothNative(m_PoligonCount + 1 + I) = -m_N3DNormalsSmoothNative(m_PoligonCount + 1 + I)
            m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + I) = -m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + I)
        Next I
    End Sub

    ' disegna il modello in wireframe
    Public Overrides Sub WireFrame(ByRef objInstance As N3DInstance.BaseInstance, _
                                ByRef objCamera As N3DInstance.BaseCamera, _
                                ByRef objViewPort As ViewPort, _
                                Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)
        ' Adds the screen outline of every visible face to GP. Directly added triangles come
        ' through m_Poly3EdgeUsed, and quads are added as four-sided outlines, so a quad's
        ' diagonal is never drawn. Culling follows the camera's behind-camera and back-face
        ' settings. With GP Nothing, the faces are still projected and m_Bound2D still grows.
        Dim I, lPolyIndex As Integer

        ' impostiamo la camera
        m_CameraRender = objCamera
        m_TransformMatrix = objInstance.TransformMatrix
        m_NormalTransformMatrix = objInstance.NormalTransformMatrix
        If Not m_WireFramePen Is Nothing Then m_WireFramePen.Dispose()
        m_WireFramePen = New Pen(objInstance.Color.ToColor(True))

        m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
        m_Camera_TypeCamera = m_CameraRender.CameraType

        ' ottiene la Bound 2D Massima dove
        ' gli oggetti dieengono visibili
        m_Bound2D = BoundingBox.Default

        m_P3Transformed = -1
        m_P4Transformed = -1

        'POLY3EDGE-------------------------------------------------------
        For I = 0 To m_Poly3EdgeUsed.Length - 1
            lPolyIndex = m_Poly3EdgeUsed(I)
            If Not Poly3EdgeVisible(lPolyIndex) Then Continue For

            Call Get_WirePoly3Edge(lPolyIndex, GP)
        Next

        'POLY4EDGE-------------------------------------------------------
        For I = 0 To m_N3DPolyQuadratics.Length - 1
            If Not Poly4EdgeVisible(I) Then Continue For

            Call Get_WirePoly4Edge(I, GP)
        Next

        m_CameraRender = Nothing
    End Sub

    ''' <summary>
    ''' Transforms the face normal and the three vertices of triangle P3 into the scratch arrays and
    ''' marks P3 as cached. Smooth normals are left untouched; PolygonTransformationScanLine is the
    ''' variant that fills them. The returned array is the member array itself.
    ''' </summary>
    Private Function Polygon3VectorsTransformation(ByVal P3 As Integer) As Array
        m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))
        m_arP3VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVA))
        m_arP3VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVB))
        m_arP3VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVC))

        m_P3Transformed = P3

        Return m_arP3VectorsTransformation
    End Function

    'ritorna un array di 4 Point3D delle trasformazioni del poligono 4 edge
    Private Function Polygon4VectorsTransformation(ByVal P4 As Integer) As Array

        ' Both halves' face normals are transformed: IPA for (A,B,C) and IPB for (C,D,A).
        m_arP4NormalTransformation(0) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPA))
        m_arP4NormalTransformation(1) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPB))

        m_arP4VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVA))
        m_arP4VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVB))
        m_arP4VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVC))
        m_arP4VectorsTransformation(3) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVD))

        m_P4Transformed = P4

        Return m_arP4VectorsTransformation
    End Function

    'restiuisce i VETTORI del poligono a 3 vertici trasformati Sullo Schermo
    Private Function Polygon3VectorsPerspective(ByVal P3 As Integer) As Array
        ' Projects the cached transform of P3, computing it first if another face is cached. It
        ' adds the screen offset and rounds to integers with CInt, which rounds halves to even.
        ' Each projected point also enlarges m_Bound2D, the 2D extent of what this call has drawn.
        Dim arP2D(2) As PointF2D
        Dim lI As Integer

        If (m_P3Transformed <> P3) Then
            Call Polygon3VectorsTransformation(P3)
        End If

        ' restituisce un'array dei vettori trasformati
        m_CameraRender.Get_CameraPerspective(m_arP3VectorsTransformation, arP2D)
        For lI = 0 To 2
            m_arP3VectorsPerspective(lI).X = CInt(arP2D(lI).X + m_sOffSet2D.X)
            m_arP3VectorsPerspective(lI).Y = CInt(arP2D(lI).Y + m_sOffSet2D.Y)

            'boundbox2D
            m_Bound2D.AddPoint(m_arP3VectorsPerspective(lI).X, _
                               m_arP3VectorsPerspective(lI).Y, 0.0F)
        Next

        Return m_arP3VectorsPerspective
    End Function

    'restiuisce i VETTORI del poligono a 4 vertici trasformati Sullo Schermo
    Private Function Polygon4VectorsPerspective(ByVal P4 As Integer) As Array
        Dim arP2D(3) As PointF2D
        Dim lI As Integer

        If (m_P4Transformed <> P4) Then
            Call Polygon4VectorsTransformation(P4)
        End If

        ' restituisce un'array dei vettori trasformati
        m_CameraRender.Get_CameraPerspective(m_arP4VectorsTransformation, arP2D)
        For lI = 0 To 3
            m_arP4VectorsPerspective(lI).X = CInt(arP2D(lI).X + m_sOffSet2D.X)
            m_arP4VectorsPerspective(lI).Y = CInt(arP2D(lI).Y + m_sOffSet2D.Y)

            'boundbox2D
            m_Bound2D.AddPoint(m_arP4VectorsPerspective(lI).X, _
                               m_arP4VectorsPerspective(lI).Y, 0.0F)
        Next

        Return m_arP4VectorsPerspective
    End Function

    '******************************************************
    'trova se un oggetto è visibile per la camera di scena
    'TRUE = visibile
    Private Function Poly3EdgeVisible(ByVal P3 As Integer) As Boolean
        ' Visibility test for WireFrame that transforms vertices only as far as needed: vertex A
        ' first, then the normal for the back-face test, then B and C, stopping at the first
        ' failure. With HideBehindShapes on, a vertex with Z >= 0 is behind the camera. It does
        ' not set m_P3Transformed, so the later projection transforms the face again.
        Dim ZMod As Single

        'prende i vertici trasformati
        m_arP3VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVA))
        'se la distanza tra la camera e il vertice è negativo
        'allora non e' visibile e non viene processato
        If m_Camera_HideBehindShapes Then
            ZMod = m_arP3VectorsTransformation(0).Z
            If ZMod >= 0 Then Return False
        End If

        '------------------------------------------------------
        ' normale visibile solo dopo aver trasformato i vertici
        '------------------------------------------------------
        m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))

        ' this part of code is resposible of polygons
        ' hide by the view
        ' the following code check for invisible
        ' polygons
        '---------------------------------------
        Dim bHidden As Boolean = False

        ' Orthographic camera: a transformed normal with positive Z marks the face as facing away.
        ' Perspective camera: the face is hidden when the dot product of transformed vertex A and
        ' the normal is negative. For example, A = (0,0,-10) with normal (0,0,1) gives -10, so the
        ' face is hidden; that normal is also hidden under the orthographic rule.
        If Not m_CanRenderBackFace Then
            ' ricerca dell'oggetto nascosto in
            ' coordinate PERSPTECTIVE
            '---------------------------------------
            If m_Camera_TypeCamera = N3DInstance.Camera.N3DCameraType.Orthographic Then
                ' tipo ORTHOGRAPHIC
                '---------------------------------------

                ' mette in ombra immediatamente tutte le facciate
                ' verso le lontananza e negative di Z
                ' esprime solo le facce visibili della camera
                If m_arP3NormalTransformation.Z > 0.0F Then
                    bHidden = True
                End If
            Else
                ' tipo PERSPECTIVE
                '---------------------------------------

                ' se la normale riferita all'oggetto è parallela con
                ' la linea in arrivo dalla camera allora scerne gli
                ' spigoli non reamente visibili in prospettxva proiettiva
                ' ottiene la normale geometric [facet normal]
                '----------------------------------------
                If m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0.0F Then
                    bHidden = True
                End If

            End If
        End If

        ' La faccia risulta NASCOSTA
        '---------------------------------------
        If bHidden Then Return False

        'poligono a visibile
        m_arP3VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVB))
        'se la distanza tra la camera e il vertice è negativo
        'allora non e' visibile e non viene processato
        If m_Camera_HideBehindShapes Then
            ZMod = m_arP3VectorsTransformation(1).Z
            If ZMod >= 0 Then Return False
        End If
        m_arP3VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPoligons(P3).IVC))
        If m_Camera_HideBehindShapes Then
            ZMod = m_arP3VectorsTransformation(2).Z
            If ZMod >= 0 Then Return False
        End If

        'POLIGONO VISIBILE - PASSATO TUTTI I PASSAGGI
        Return True
    End Function

    'ritorna TRUE se il poligono non e' dietro la la camera
    'calcolon la trasformazion se il calcolo non e'mai stato eseguito non e' stato mai avviato
    'oppure se il calcolo e' runnato su un poligono diverso
    Private Function Poly3EdgeCheckBehind(ByVal P3 As Integer) As Boolean
        ' Returns True when triangle P3 is not behind the camera, transforming it first unless it
        ' is cached. Only the behind-camera test is applied; back faces pass.
        If (m_P3Transformed <> P3) Then
            Call Polygon3VectorsTransformation(P3)
        End If

        If Not Check_Behind() Then
            Return True
        End If
        'altrimenti il poligono e' dietro la camera
        Return False
    End Function

    ''' <summary>
    ''' Reads the cached triangle. With HideBehindShapes on, any vertex at Z &gt;= 0 puts the face
    ''' behind the camera; with it off, no face is ever behind.
    ''' </summary>
    Private Function Check_Behind() As Boolean
        If m_Camera_HideBehindShapes Then
            'vertices camera visibility test
            If m_arP3VectorsTransformation(0).Z >= 0 Then Return True
            If m_arP3VectorsTransformation(1).Z >= 0 Then Return True
            If m_arP3VectorsTransformation(2).Z >= 0 Then Return True
        End If
        Return False
    End Function

    'implica di avere gia calcolato il poligono3vectortransformation
    Private Function Check_Hidden() As Boolean
        ' Back-face test on the cached transformed triangle and normal, with the same rules as
        ' Poly3EdgeVisible. It always returns False when back faces may be drawn.
        If Not m_CanRenderBackFace Then
            If m_Camera_TypeCamera = N3DInstance.Camera.N3DCameraType.Orthographic Then
                'tipo ortogonale
                If m_arP3NormalTransformation.Z > 0.0F Then
                    Return True
                End If
            Else
                'single face coloring
                If m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0.0F Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    'ritorna TRUE se il poligono e' visibile
    '################## P4 #################
    Private Function Poly4EdgeVisible(ByVal P4 As Integer) As Boolean

        ' Quad version of Poly3EdgeVisible. A and C come first because both halves contain them.
        ' Each half is then culled by dotting its own normal with one of its vertices (A for IPA,
        ' C for IPB), and the quad is hidden if either half faces away. B and D are transformed
        ' last.
        m_arP4VectorsTransformation(0) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVA))
        'se la distanza tra la camera e il vertice è negativo
        'allora non e' visibile e non viene processato
        If m_Camera_HideBehindShapes Then
            If m_arP4VectorsTransformation(0).Z >= 0 Then
                Return False
            End If
        End If
        m_arP4VectorsTransformation(2) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVC))
        If m_Camera_HideBehindShapes Then
            If m_arP4VectorsTransformation(2).Z >= 0 Then
                Return False
            End If
        End If

        '------------------------------------------------------
        ' normale visibile solo dopo aver trasformato i vertici
        '------------------------------------------------------
        m_arP4NormalTransformation(0) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPA))
        m_arP4NormalTransformation(1) = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(m_N3DPolyQuadratics(P4).IPB))

        Dim bHidden As Boolean = False

        ' this part of code is resposible of polygons
        ' hide by the view
        ' the following code check for invisible
        ' polygons
        '------------------------------------------
        If Not m_CanRenderBackFace Then
            ' ricerca dell'oggetto nascosto in
            ' coordinate PERSPTECTIVE
            '------------------------------------------
            If m_Camera_TypeCamera = N3DInstance.Camera.N3DCameraType.Orthographic Then
                ' tipo ORTHOGRAPHIC
                '------------------------------------------

                ' mette in ombra immediatamente tutte le facciate
                ' verso le lontananza e negative di Z
                ' esprime solo le facce visibili della camera
                If m_arP4NormalTransformation(0).Z > 0.0F Then
                    bHidden = True
                End If
                If m_arP4NormalTransformation(1).Z > 0.0F Then
                    bHidden = True
                End If
            Else
                ' tipo PERSPECTIVE
                '------------------------------------------

                ' se la normale riferita all'oggetto è parallela con
                ' la linea in arrivo dalla camera allora scerne gli
                ' spigoli non reamente visibili in prospettxva proiettiva
                ' ottiene la normale geometric [facet normal]
                '---------------------------------------
                If m_arP4VectorsTransformation(0).DOT(m_arP4NormalTransformation(0)) < 0.0F Then
                    bHidden = True
                End If
                If m_arP4VectorsTransformation(2).DOT(m_arP4NormalTransformation(1)) < 0.0F Then
                    bHidden = True
                End If
            End If
        End If

        ' La faccia risulta NASCOSTA
        '---------------------------------------
        If bHidden Then
            Return False
        End If

        '#################### P4 #################
        'poligono b visibile
        m_arP4VectorsTransformation(1) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVB))
        'se la distanza tra la camera e il vertice è negativo
        'allora non e' visibile e non viene processato
        If m_Camera_HideBehindShapes Then
            If m_arP4VectorsTransformation(1).Z >= 0 Then
                Return False
            End If
        End If
        m_arP4VectorsTransformation(3) = m_TransformMatrix.VertexMultiply(m_N3DVerticesNative(m_N3DPolyQuadratics(P4).IVD))
        If m_Camera_HideBehindShapes Then
            If m_arP4VectorsTransformation(3).Z >= 0 Then
                Return False
            End If
        End If

        'POLIGONO VISIBILE - PASSATO TUTTI I PASSAGGI
        Return True
    End Function

    ''' <summary>
    ''' Returns True when no corner of quad P4 lies behind the camera, transforming the quad first
    ''' unless it is cached.
    ''' </summary>
    Private Function Poly4EdgeCheckBehind(ByVal P4 As Integer) As Boolean
        If (m_P4Transformed <> P4) Then
            Call Polygon4VectorsTransformation(P4)
        End If

        If Not Check_Behind4Edge() Then
            Return True
        End If
        'altrimenti il poligono e' dietro la camera
        Return False
    End Function

    Private Function Check_Behind4Edge() As Boolean
        If m_Camera_HideBehindShapes Then
            'vertices camera visibility test
            If m_arP4VectorsTransformation(0).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(1).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(2).Z >= 0 Then Return True
            If m_arP4VectorsTransformation(3).Z >= 0 Then Return True
        End If
        Return False
    End Function

    'implica di avere gia calcolato il poligono3vectortransformation
    Private Function Check_Hidden4Edge() As Boolean
        ' Back-face test for the cached quad; it returns True when either half faces away.
        If Not m_CanRenderBackFace Then
            If m_Camera_TypeCamera = N3DInstance.Camera.N3DCameraType.Orthographic Then
                'tipo ortogonale

                If m_arP4NormalTransformation(0).Z > 0.0F Then Return True
                If m_arP4NormalTransformation(1).Z > 0.0F Then Return True
            Else
                If m_arP4VectorsTransformation(0).DOT(m_arP4NormalTransformation(0)) < 0.0F Then Return True

                'next face cull
                If m_arP4VectorsTransformation(2).DOT(m_arP4NormalTransformation(1)) < 0.0F Then Return True

            End If
        End If
        Return False
    End Function

    '######## P4 #############
    'disegna il poligono Wireframe 4 edge
    Private Sub Get_WirePoly4Edge(ByRef P4 As Integer, ByRef GP As Drawing2D.GraphicsPath)
        ' Projects quad P4 and adds its four corners to GP as one closed polygon. arPWired is the
        ' member array itself, not a copy, so clearing it only drops the local reference.
        Dim arPWired(3) As Point2D
        Dim arP(3) As Point

        Call Polygon4VectorsPerspective(P4)
        arPWired = m_arP4VectorsPerspective

        If Not GP Is Nothing Then
            ReDim arP(3)
            arP(0).X = NumberInRange(arPWired(0).X, cstMaxClippingRange)
            arP(0).Y = NumberInRange(arPWired(0).Y, cstMaxClippingRange)
            arP(1).X = NumberInRange(arPWired(1).X, cstMaxClippingRange)
            arP(1).Y = NumberInRange(arPWired(1).Y, cstMaxClippingRange)
            arP(2).X = NumberInRange(arPWired(2).X, cstMaxClippingRange)
            arP(2).Y = NumberInRange(arPWired(2).Y, cstMaxClippingRange)
            arP(3).X = NumberInRange(arPWired(3).X, cstMaxClippingRange)
            arP(3).Y = NumberInRange(arPWired(3).Y, cstMaxClippingRange)
            GP.AddPolygon(arP)

            arP = Nothing
        End If
        arPWired = Nothing
    End Sub

    'disegna il poligono Wireframe 3 edge
    Private Sub Get_WirePoly3Edge(ByRef P3 As Integer, ByRef GP As Drawing2D.GraphicsPath)
        ' Triangle counterpart of Get_WirePoly4Edge, with the same sharing of the member array.
        Dim arPWired(2) As Point2D
        Dim arP(2) As Point

        'usato solo in wireframe.
        '********************************************************************
        Call Polygon3VectorsPerspective(P3)
        arPWired = m_arP3VectorsPerspective

        If Not GP Is Nothing Then
            ReDim arP(2)
            arP(0).X = NumberInRange(arPWired(0).X, cstMaxClippingRange)
            arP(0).Y = NumberInRange(arPWired(0).Y, cstMaxClippingRange)
            arP(1).X = NumberInRange(arPWired(1).X, cstMaxClippingRange)
            arP(1).Y = NumberInRange(arPWired(1).Y, cstMaxClippingRange)
            arP(2).X = NumberInRange(arPWired(2).X, cstMaxClippingRange)
            arP(2).Y = NumberInRange(arPWired(2).Y, cstMaxClippingRange)
            GP.AddPolygon(arP)

            arP = Nothing
        End If
        arPWired = Nothing
    End Sub

    ''' <summary>
    ''' Computes the face normal of lIndex as the cross product (I - J) x (K - J), scaled to length
    ''' 100, or zero when the three vertices are collinear or coincide. For I = (1,0,0), J = (0,0,0)
    ''' and K = (0,1,0): f = (1,0,0), l = (0,1,0) and n = (0,0,1), stored as (0,0,100). Swapping two
    ''' corners reverses the normal.
    ''' </summary>
    Private Sub Refresh_Poligon(ByVal lIndex As Integer)
        Dim I, J, K As Integer
        Dim fX, fY, fZ As Single
        Dim dDegradingFactor As Single
        Dim lX, lY, lZ As Single
        Dim nX, nY, nZ As Single
        Dim InvDivided As Single

        I = m_N3DPoligons(lIndex).IVA
        J = m_N3DPoligons(lIndex).IVB
        K = m_N3DPoligons(lIndex).IVC

        ' Fixed length for face normals. The culling tests and Get_IntersectRay use only their
        ' signs and component ratios, and Get_Surface normalizes sums of them.
        dDegradingFactor = 100.0F

        fX = m_N3DVerticesNative(I).X - m_N3DVerticesNative(J).X
        fY = m_N3DVerticesNative(I).Y - m_N3DVerticesNative(J).Y
        fZ = m_N3DVerticesNative(I).Z - m_N3DVerticesNative(J).Z
        lX = m_N3DVerticesNative(K).X - m_N3DVerticesNative(J).X
        lY = m_N3DVerticesNative(K).Y - m_N3DVerticesNative(J).Y
        lZ = m_N3DVerticesNative(K).Z - m_N3DVerticesNative(J).Z

        'crosslight
        '---------------------
        nX = fY * lZ - fZ * lY
        nY = fZ * lX - fX * lZ
        nZ = fX * lY - fY * lX

        'modulolight
        '---------------------
        InvDivided = Sqrt(nX * nX + nY * nY + nZ * nZ)

        If InvDivided = 0 Then
            nX = 0
            nY = 0
            nZ = 0
        Else
            InvDivided = 1 / InvDivided * dDegradingFactor
            nX *= InvDivided
            nY *= InvDivided
            nZ *= InvDivided
        End If

        'differentlight
        '--------------------
        m_N3DNormalsNative(lIndex).X = nX
        m_N3DNormalsNative(lIndex).Y = nY
        m_N3DNormalsNative(lIndex).Z = nZ
    End Sub

    ' quando un array viene aggiunto usando la funzione ADD
    ' viene cristallizzato dentro il database
    ' non è possibile aggiungere punti se non si invoca
    ' la funzione RESET
    Public Overrides Sub FinishCompute()
        ' Trims every growable array to its used length and resets the smooth normals to face
        ' normals. It runs once until the next addition clears m_bFinishComputed. The flag is set
        ' before the work because FacetNormals calls back into this method.
        If m_bFinishComputed Then Exit Sub
        m_bFinishComputed = True

        'Nessun Coordinata
        If (m_VerticesCount <= 0 Or m_PoligonCount < 0) Then
            ' se non ci sono punti validi si settkppa la boundbox
            m_BoundNative = BoundingBox.Default
        End If

        ' ridimensiona gli array
        ' in base alle esigenze dell'utente
        ReDim Preserve m_N3DVerticesNative(m_VerticesCount)
        ReDim Preserve m_Poly3EdgeUsed(m_Poly3EdgeCount)
        ' With no faces, ReDim Preserve to -1 leaves zero-length arrays, and the render entry
        ' points test for those.
        ReDim Preserve m_N3DPoligons(m_PoligonCount)
        ReDim Preserve m_N3DNormalsNative(m_PoligonCount)
        ReDim Preserve m_N3DPolyQuadratics(m_Poly4EdgeCount)

        ' Three blocks of m_PoligonCount + 1 slots: 4 faces give 12 slots, indexes 0 to 11. ReDim
        ' without Preserve discards any earlier smooth normals.
        ReDim m_N3DNormalsSmoothNative(((m_PoligonCount + 1) * 3) - 1)
        Call FacetNormals()

    End Sub

    'ritorna un arrai di poligoni
    Public Function GetPoligons() As Mesh.Poly3Edge()
        ' These accessors return the mesh's own arrays, so callers see later changes and their
        ' writes change the mesh. Before FinishCompute, the arrays include spare capacity.
        GetPoligons = m_N3DPoligons
    End Function

    'ritorna un arrai di vertici
    Public Function GetArrayVerticesNative() As Point3D()
        Return m_N3DVerticesNative
    End Function

    'ritorna un arrai di poligoni
    Friend Function GetArrayPoly3Edge() As Mesh.Poly3Edge()
        Return m_N3DPoligons
    End Function

    ' ottiene l'array di poligoni
    Friend Function GetArrayPoly4Edge() As Mesh.Poly4Edge()
        Return m_N3DPolyQuadratics
    End Function

    'ritorna un arrai di poligoni
    Friend Function GetArrayPoly3EdgeUsed() As Integer()
        Return m_Poly3EdgeUsed
    End Function

    'ritorna un arrai di normali
    Public Function GetArrayNormalsNative() As Point3D()
        Return m_N3DNormalsNative
    End Function

    'ritorna un arrai di normali
    Friend Function GetArrayNormalsSmoothNative() As Point3D()
        Return m_N3DNormalsSmoothNative
    End Function

    '################################################################################################
    '################################################################################################
    '################################################################################################
    Public Overrides Function GetPrecalcInstance(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As N3DShape.BaseShape) As N3DPrecalc.BasePrecalc
        Try
            ' Builds the precalc object for a mesh shape. Any other shape type raises an
            ' exception, which is rethrown wrapped in N3DException.
            If Not TypeOf v_Shape Is Mesh Then
                Throw New Exception("Shape must be of Mesh type!")
            End If
            Return New N3DPrecalc.Mesh(v_Instance, DirectCast(v_Shape, Mesh))
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    Friend Overridable Overloads Sub Precalc(ByVal RTParameters As Scene.RT_Parameters, ByVal CurrentInstance As N3DInstance.BaseInstance)
        ' A Static local in an instance method is kept per Mesh instance; it holds the parameters
        ' of the last rebuild. A fresh mesh always rebuilds, because Initialize sets
        ' m_bRefreshPrecalc.
        Static OldRT_Parameters As New Scene.RT_Parameters

        If Not m_bRefreshPrecalc And OldRT_Parameters.Equals(RTParameters) Then
            Exit Sub
        End If
        ' The octree is built first, then the plane data; both read the current vertex and face
        ' arrays.
        Call CreateOctree(RTParameters)
        Call PrecalcArray()
        OldRT_Parameters = RTParameters
        m_bRefreshPrecalc = False
    End Sub

    ''' <summary>
    ''' For each face, computes the plane through its three vertices, the dominant axis of its face
    ''' normal and a widened bounding box, and lists the face in m_PolyListID.
    ''' </summary>
    Private Sub PrecalcArray()
        Dim P3 As Integer
        Dim nX, nNX, nY, nNY, nZ, nNZ As Single
        Dim VA, VB, VC As Integer
        Dim PX, PY, PZ As Single
        Dim AX, AY, AZ As Single
        Dim BX, BY, BZ, cX, cY, cZ As Single
        Dim pPolyVertices(2) As Point3D
        Dim nP() As Point3D

        m_PolyListID.Clear()
        ' reserves polygon ---------------------------
        If m_PoligonCount + 1 > m_PolyListID.Capacity Then
            m_PolyListID.Capacity = m_PoligonCount + 1
        End If

        ' resize ---------------------------
        ReDim m_PlaneEquations(m_PoligonCount)
        ReDim m_BoundingPoligons(m_PoligonCount)

        ' lets go ---------------------------
        For P3 = 0 To m_PoligonCount
            m_PolyListID.Add(P3)

            '-----------------------------------------
            'ottiene le normali del poligono dalle facce
            '-----------------------------------------
            VA = m_N3DPoligons(P3).IVA
            pPolyVertices(0) = m_N3DVerticesNative(VA)
            nX = m_N3DVerticesNative(VA).X
            nY = m_N3DVerticesNative(VA).Y
            nZ = m_N3DVerticesNative(VA).Z
            VB = m_N3DPoligons(P3).IVB
            pPolyVertices(1) = m_N3DVerticesNative(VB)
            PX = m_N3DVerticesNative(VB).X
            PY = m_N3DVerticesNative(VB).Y
            PZ = m_N3DVerticesNative(VB).Z
            VC = m_N3DPoligons(P3).IVC
            pPolyVertices(2) = m_N3DVerticesNative(VC)
            AX = m_N3DVerticesNative(VC).X
            AY = m_N3DVerticesNative(VC).Y
            AZ = m_N3DVerticesNative(VC).Z

            ' (A, B, C) is the plane normal built from the vertices, in the determinant form of
            ' the plane through three points, and D = -(A*x + B*y + C*z) at any vertex. Vertices
            ' (0,0,0), (1,0,0) and (0,1,0) give A = 0, B = 0, C = 1 and D = 0, the plane z = 0.
            m_PlaneEquations(P3).A = nY * (PZ - AZ) + PY * (AZ - nZ) + AY * (nZ - PZ)
            m_PlaneEquations(P3).B = nZ * (PX - AX) + PZ * (AX - nX) + AZ * (nX - PX)
            m_PlaneEquations(P3).C = nX * (PY - AY) + PX * (AY - nY) + AX * (nY - PY)
            m_PlaneEquations(P3).D = -nX * (PY * AZ - AY * PZ) - PX * (AY * nZ - nY * AZ) - _
                                      AX * (nY * PZ - PY * nZ)

            BX = Abs(m_N3DNormalsNative(P3).X)
            BY = Abs(m_N3DNormalsNative(P3).Y)
            BZ = Abs(m_N3DNormalsNative(P3).Z)

            ' The largest absolute component of the face normal picks the axis to drop; ties go to
            ' X first, then Y. Normal (0,0,100) gives case 0 and projection onto the X-Y plane,
            ' and (60,60,10) gives case 1.
            If BX >= BY And BX >= BZ Then
                m_PlaneEquations(P3).ParticularCase = 1
            ElseIf BY >= BX And BY >= BZ Then
                m_PlaneEquations(P3).ParticularCase = 2
            Else
                m_PlaneEquations(P3).ParticularCase = 0
            End If

            'calcolo dei limiti di boundbingbox
            m_BoundingPoligons(P3) = BoundingBox.Default
            m_BoundingPoligons(P3).AddPoint(m_N3DVerticesNative(m_N3DPoligons(P3).IVA))
            m_BoundingPoligons(P3).AddPoint(m_N3DVerticesNative(m_N3DPoligons(P3).IVB))
            m_BoundingPoligons(P3).AddPoint(m_N3DVerticesNative(m_N3DPoligons(P3).IVC))
            ' Widened by IncrementPercentage(0.005!) before Get_IntersectRay compares hit points
            ' against it.
            m_BoundingPoligons(P3).IncrementPercentage(0.005!)
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the octree from scratch. The root box encloses every face vertex, each face index
    ''' is inserted with its own widened box, and Optimize runs last. Depth and the minimum element
    ''' count come from the ray-tracing parameters.
    ''' </summary>
    Private Sub CreateOctree(ByVal RTParameters As Scene.RT_Parameters)
        Dim MM As BoundingBox
        Dim BNDBox_Intersection As BoundingBox = BoundingBox.Default
        Dim lJ As Integer
        Dim lUbound As Integer
        Dim arBB() As BoundingBox
        're-init octree
        If Not m_OcTree Is Nothing Then
            m_OcTree.Dispose()
        End If
        m_OcTree = New N3DOctree.OcTreeMesh

        m_OcTree.MaxDepth = RTParameters.Octree_Mesh_Depth
        m_OcTree.MinFindElements = RTParameters.Octree_Mesh_MinFoundElements

        ' migliore rapporto root/boundingbox
        lUbound = m_N3DPoligons.Length - 1
        ReDim arBB(lUbound)
        For lJ = 0 To lUbound
            MM = BoundingBox.Default

            MM.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVA))
            MM.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVB))
            MM.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVC))
            MM.IncrementPercentage(0.005!)

            arBB(lJ) = MM
            BNDBox_Intersection.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVA))
            BNDBox_Intersection.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVB))
            BNDBox_Intersection.AddPoint(m_N3DVerticesNative(m_N3DPoligons(lJ).IVC))
        Next

        BNDBox_Intersection.IncrementPercentage(0.005!)

        m_OcTree.ResetRoot(BNDBox_Intersection)
        'aggiunge i poligon octree
        For lJ = 0 To lUbound
            Me.m_OcTree.Add(lJ, arBB(lJ))
        Next

        m_OcTree.Optimize()
    End Sub

    ''' <summary>
    ''' Runs on the base BeforeDispose event. It drops this mesh's references to the scan tables and
    ''' to the viewport buffers it last drew into; the viewport still holds its own references to
    ''' those buffers.
    ''' </summary>
    Private Sub BeforeDisposeSL(ByVal source As N3DDispose, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose
        If Not ScanFlat Is Nothing Then
            ScanFlat = Nothing
        End If
        If Not ScanGouraud Is Nothing Then
            ScanGouraud = Nothing
        End If
        If Not ScanGouraud2 Is Nothing Then
            ScanGouraud2 = Nothing
        End If
        If Not ScanPhong Is Nothing Then
            ScanPhong = Nothing
        End If

        If Not m_Buffer Is Nothing Then
            m_Buffer = Nothing
        End If

        If Not m_ZBuffer Is Nothing Then
            m_ZBuffer = Nothing
        End If

        If Not m_ZBufferTransparent Is Nothing Then
            m_ZBufferTransparent = Nothing
        End If

        If Not m_ABuffer Is Nothing Then
            m_ABuffer = Nothing
        End If
    End Sub


    '#############################################################################
    '#############################################################################
    '###################### Gouraud ##############################################
    '#############################################################################
    '#############################################################################

    Public Overrides Sub Gouraud(ByRef objInstance As N3DInstance.BaseInstance, _
                                 ByRef objCamera As N3DInstance.BaseCamera, _
                                 ByRef objViewPort As ViewPort, _
                                 ByRef colLights() As N3DInstance.Light)

        ' Gouraud entry point: copies camera, matrices, viewport buffers and clip area into
        ' fields, picks the base color and material, sizes the row table, and then hands every
        ' face to Gouraud2.
        Dim InstanceColor As Color
        Dim bInstanceTransparent As Boolean
        Dim tmpMatColor As N3DColor.ColorF


        Try
            ' An empty face array draws nothing.
            If m_N3DPoligons.Length <= 0 Then Exit Sub

            m_CameraRender = objCamera
            m_objInstance = objInstance
            m_objMaterial = objInstance.Material

            ' dimensioni ottiche dell'oggetto
            ' dalla camera all'object trasform
            m_TransformMatrix = objInstance.TransformMatrix
            m_NormalTransformMatrix = objInstance.NormalTransformMatrix

            ' misure delviewport requitas to setup the camera parameters
            m_ClipArea = objViewPort.ClipArea
            ' Right and Down become inclusive limits for the row table and the clipping tests.
            m_ClipArea.Right -= 1
            m_ClipArea.Down -= 1
            m_XBuffer = objViewPort.XBuffer
            m_ScreenSize = objViewPort.ScreenSize
            m_Buffer = objViewPort.Buffer
            m_ZBuffer = objViewPort.ZBuffer
            m_bColorBuffer = objViewPort.GetBuffer
            m_sOffSet2D = objViewPort.OffSet2D
            m_ABufferAA = objViewPort.ABufferAA
            m_ABuffer = objViewPort.ABuffer
            m_sWeightABuffer = objViewPort.WeightABuffer

            ' dim. ottiche della camera
            ' le dimensioni della camera

            m_bUseExternalEngine = objViewPort.UseExternalEngine
            m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
            m_Camera_TypeCamera = m_CameraRender.CameraType

            m_MinZ = objViewPort.MinZ
            m_MaxZ = objViewPort.MaxZ

            ' Exposure and gamma become a multiplier and an exponent once per call. A gamma below
            ' 1 is treated as 1, so the exponent is at most 1; gamma 2 gives 0.5.
            m_ExposurePrecalc = 2.0F ^ m_CameraRender.Exposure
            m_GammaPrecalc = 1.0F / Clamp(m_CameraRender.Gamma, 1.0F, 100.0F)

            ' ottiene la Bound 2D Massima dove
            ' gli oggetti dieengono visibili
            m_Bound2D = BoundingBox.Default

            ' usato per indicare se un poligono e' gia stato 
            ' trasformato (vedi polygon3vectortransformation)
            m_P3Transformed = -1

            ' With SimpleMaterial or FlatColor, the instance material is ignored: the instance
            ' color is the base color, and the default material lights the faces.
            If objViewPort.SimpleMaterial Or objViewPort.FlatColor Then
                m_objMaterial = Nothing
            End If

            bInstanceTransparent = False
            If Not m_objMaterial Is Nothing Then
                ' Opacity below 1 marks the instance transparent, which makes the internal
                ' rasterizer skip one pixel in each 2x2 block. InstanceColor then comes from 1
                ' minus the opacity map value, with each channel clamped to 0..1.
                If m_objMaterial.OpacityMap.Intensity < 1.0F Then bInstanceTransparent = True
            End If

            If m_objMaterial Is Nothing Then
                InstanceColor = objInstance.Color.ToColor(True)
                m_objMaterial = g_DefaultMaterial

            Else
                If bInstanceTransparent Then
                    tmpMatColor = m_objMaterial.OpacityMap.Get_Value(m_RenderSession)
                    tmpMatColor.Set_Values(1.0F - tmpMatColor.R, 1.0F - tmpMatColor.G, 1.0F - tmpMatColor.B)
                Else
                    tmpMatColor = m_objMaterial.ColorMap.Get_Value(m_RenderSession)
                End If
                tmpMatColor.R = Clamp(tmpMatColor.R, 0.0F, 1.0F)
                tmpMatColor.G = Clamp(tmpMatColor.G, 0.0F, 1.0F)
                tmpMatColor.B = Clamp(tmpMatColor.B, 0.0F, 1.0F)

                ' converte il colore calcolato trs 0 - 1 sulla 
                ' palette assoulta 0 - 255
                InstanceColor = tmpMatColor.ToColor(True)
            End If

            m_RenderSession.SetScanLineAttributes(m_CameraRender, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

            ' One row entry per scan line, from 0 to the inclusive bottom of the clip area.
            ReDim ScanGouraud2(m_ClipArea.Down)

            'Draw the poly
            'set camera transformation matrix
            m_P3Transformed = -1
            Call Gouraud2(colLights, objViewPort, InstanceColor, bInstanceTransparent)

            m_CameraRender = Nothing

        Catch ex As Exception
            m_CameraRender = Nothing

            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    'used internally by routine public
    'nella gestione gouraud2 non esiste la scia dei poligoni in gouraud
    'ma tutti i poligoni vengono rappresentati in un oacchetto di
    'gouraud2triangle che poi sarà interpretato da un software con motore esterno
    'nell'immagine di camera non esiste nessun poligono gouraud ma esiste
    'un pacchetto di gouraud2triangle che poi saranno renderizzati da un altro sowftare
    Private Sub Gouraud2(ByRef arLights() As N3DInstance.Light, ByVal objViewPort As ViewPort, ByVal InstanceColor As Color, ByVal bTransparent As Boolean)
        ' For each face: transform the three vertices, drop faces behind the camera, cull or flag
        ' back faces, and drop faces whose projected box misses the clip area. Then compute a
        ' color for each corner, and either rasterize the face into the viewport buffers or append
        ' a packed triangle for an external engine.
        Dim I As Integer
        Dim arSinglePolySmoothNormal(2) As N3DColor.ColorF
        Dim Gouraud2DTriangle() As Gouraud2DTriangle
        Dim tmpArSinglePolySmoothNormal() As N3DColor.ColorF
        Dim arColor(2) As N3DColor.ColorF
        Dim arBackFace(2) As N3DColor.ColorF 'variabile per la visione del poligono
        Dim arRenderVertices() As PointF2D
        Dim bColorFill As Boolean
        Dim bVertOrder As Boolean
        Dim VerticeColor As N3DColor.ColorF

        Dim Tmp_ColorChan, Tmp_R, Tmp_G, Tmp_B As Integer
        Dim Tmp_ColorArray() As N3DColor.ColorF
        Dim lMax As Gouraud2DTriangle

        Dim ArrayIndex As Integer
        Dim VerticeID As Integer
        Dim FaceID As Integer

        Dim N2D0, N2D1, N2D2, N2D3 As Integer
        Dim iBuff As Integer
        Dim iSelectID(2) As Integer
        Dim ZMax As Single
        Dim arRenderVertices2D() As Point2D

        ' 2d bound for triangle clip
        Dim b2D As BoundingBox2D, bFrustum2D As BoundingBox2D

        ' init memoria di triangoli gouraud2
        ReDim Gouraud2DTriangle(-1)

        ' lavoriamo con il motore interno o esterno
        ' a seconda se un programma puo utilizzare un motore di render
        ' quale direct3d, openg impostando la variabile a true
        iBuff = -1
        bColorFill = False

        ' poligon backface build
        ' ====================================================================================
        bFrustum2D = New BoundingBox2D
        ' The clip area as a 2D box for the quick reject below. It is compared with projected
        ' points before the screen offset is added.
        bFrustum2D.XMin = m_ClipArea.Left
        bFrustum2D.YMin = m_ClipArea.Top
        bFrustum2D.XMax = m_ClipArea.Right
        bFrustum2D.YMax = m_ClipArea.Down

        ' i vertici arRenderVertexIndex3 puntano
        ' alla giusta scelta nel render vertice
        For I = 0 To 2
            arColor(I) = N3DColor.ColorF.Zero
            arSinglePolySmoothNormal(I) = N3DColor.ColorF.Zero
            arBackFace(I) = N3DColor.ColorF.Zero
        Next I

        arRenderVertices = New PointF2D(2) {}

        'coloring
        ' ====================================================================================
        ReDim Gouraud2DTriangle(m_N3DPoligons.Length)

        ' Flat color for FlatColor mode, converted once per call.
        VerticeColor = New N3DColor.ColorF(InstanceColor)
        ' Per-vertex color cache for FastShade, indexed by vertex, created fresh each call.
        ReDim Tmp_ColorArray(m_N3DVerticesNative.Length)


        ' Visits every entry of m_N3DPoligons, quad halves included. Each pass first fills
        ' m_arP3VectorsTransformation, which RenderPoly_Gouraud2 later reads for depth.
        For FaceID = 0 To m_N3DPoligons.Length - 1
            'rtceia le normali ad ogni faccia
            'inverso time 1
            'trasforma il poligono e lo sottomette alla camera
            m_TransformMatrix.VertexMultiply_3Vertices(m_N3DVerticesNative(m_N3DPoligons(FaceID).IVA), m_N3DVerticesNative(m_N3DPoligons(FaceID).IVB), m_N3DVerticesNative(m_N3DPoligons(FaceID).IVC), m_arP3VectorsTransformation)

            ' this part of code is resposible of polygons
            ' hide by the view
            ' the following code check for invisible
            ' polygons
            bVertOrder = True
            bColorFill = False
            ' With HideBehindShapes on, the face survives only if all three vertices have Z < 0;
            ' any vertex at Z >= 0 rejects it.
            If m_Camera_HideBehindShapes Then
                If m_arP3VectorsTransformation(0).Z < 0 Then
                    If m_arP3VectorsTransformation(1).Z < 0 Then
                        If m_arP3VectorsTransformation(2).Z >= 0 Then
                            bVertOrder = False
                        End If
                    Else
                        bVertOrder = False
                    End If
                Else
                    bVertOrder = False
                End If
            End If

            ' Back faces are dropped, or kept with bColorFill set when CanRenderBackFace is on.
            ' Front faces also get bColorFill when the normals are inverted. bColorFill only
            ' changes the vertex order handed to an external engine.
            If bVertOrder Then
                m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(FaceID))

                ' ricerca dell'oggetto nascosto in
                ' coordinate PERSPTECTIVE
                If m_Camera_TypeCamera = N3DInstance.Camera.N3DCameraType.Orthographic Then
                    ' tipo ORTHOGRAPHIC
                    ' mette in ombra immediatamente tutte le facciate
                    ' verso le lontananza e negative di Z
                    ' esprime solo le facce visibili della camera
                    If m_arP3NormalTransformation.Z > 0 Then
                        If m_CanRenderBackFace Then
                            bColorFill = True
                        Else
                            bVertOrder = False
                        End If
                    ElseIf m_NormalsInverted Then
                        bColorFill = True
                    End If
                Else
                    ' tipo PERSPECTIVE
                    ' se la normale riferita all'oggetto è parallela con
                    ' la linea in arrivo dalla camera allora scerne gli
                    ' spigoli non reamente visibili in prospettxva proiettiva
                    ' ottiene la normale geometric [facet normal]
                    If m_arP3VectorsTransformation(0).DOT(m_arP3NormalTransformation) < 0 Then
                        If m_CanRenderBackFace Then
                            bColorFill = True
                        Else
                            bVertOrder = False
                        End If
                    ElseIf m_NormalsInverted Then
                        bColorFill = True
                    End If
                End If
            End If

            ' poligono visibile non oltre pixel esterni
            ' il view port
            ' ogni poligono che sporgerà non o renderizzerà
            If bVertOrder Then
                ' trova alcuni clip per poligoni prima di
                ' inviarli al renderer
                m_CameraRender.Get_CameraPerspective(m_arP3VectorsTransformation, arRenderVertices)

                b2D = BoundingBox2D.Default

                For ArrayIndex = 0 To 2
                    b2D.AddPoint(arRenderVertices(ArrayIndex).X, arRenderVertices(ArrayIndex).Y)
                Next

                ' Faces whose projected box lies wholly outside the clip area are dropped here;
                ' partly visible faces are clipped per row later.
                bVertOrder = bFrustum2D.CheckBoxIntersection(b2D)
            End If

            If bVertOrder Then
                ' Trova il BOUNDINGBOX
                For ArrayIndex = 0 To 2
                    m_Bound2D.AddPoint(arRenderVertices(ArrayIndex).X, arRenderVertices(ArrayIndex).Y, 0.0F)
                Next

                ' Corner colors are computed only when the color buffer is in use.
                If m_bColorBuffer Then
                    'clear the face buffers
                    If objViewPort.FlatColor = True Then
                        arColor(0) = VerticeColor
                        arColor(1) = VerticeColor
                        arColor(2) = VerticeColor
                    Else
                        ' trasoforma il poligono smoothing-polygon
                        m_NormalTransformMatrix.VertexMultiply_3Vertices(m_N3DNormalsSmoothNative(FaceID), _
                                                                         m_N3DNormalsSmoothNative(m_PoligonCount + 1 + FaceID), _
                                                                         m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + FaceID), _
                                                                         m_arNormalSmoothTransformation)

                        ' trova l'intersezione della normale ritornando
                        ' ad un solo valore di lunghezza unitario
                        ' questo valore viene ricalcolato sia dopo una
                        ' trasformazione di scalatura, allungamento oppure
                        ' rimpicciolimento che rtceslamento della superfice.

                        For ArrayIndex = 0 To 2
                            ' The normal matrix can change a normal's length (a uniform scale of 2
                            ' doubles it), so each corner normal is normalized again before
                            ' lighting.
                            m_arNormalSmoothTransformation(ArrayIndex).Normalize()
                        Next

                        'begin lighting calc
                        Dim objRenderMaterial As N3DMaterial.BaseMaterial
                        If m_objMaterial Is Nothing Then
                            objRenderMaterial = g_DefaultMaterial
                        Else
                            objRenderMaterial = m_objMaterial
                        End If

                        ' FastShade lights each mesh vertex once per call: the first face to reach
                        ' a vertex computes its color from that face's corner normal, and later
                        ' faces reuse it. A cached color whose Average is 0 looks unset and is
                        ' computed again. Without FastShade, every corner is lit anew.
                        If (objViewPort.FastShade) Then
                            'fast-smoothness
                            VerticeID = 0
                            For ArrayIndex = 0 To 2
                                Select Case ArrayIndex
                                    Case 0
                                        VerticeID = m_N3DPoligons(FaceID).IVA
                                    Case 1
                                        VerticeID = m_N3DPoligons(FaceID).IVB
                                    Case 2
                                        VerticeID = m_N3DPoligons(FaceID).IVC
                                End Select
                                If Tmp_ColorArray(VerticeID).Average = 0.0F Then
                                    m_RenderSession.SetScanLinePoint(m_arP3VectorsTransformation(ArrayIndex), m_arNormalSmoothTransformation(ArrayIndex))
                                    Tmp_ColorArray(VerticeID) = objRenderMaterial.Get_SurfaceScanLine(m_RenderSession, arLights)

                                    ' esposizione accesa la ottenimento del contrast
                                    If Not m_ExposurePrecalc = 1.0F Then Tmp_ColorArray(VerticeID) *= m_ExposurePrecalc
                                    ' gamma
                                    If Not m_GammaPrecalc = 1.0F Then Tmp_ColorArray(VerticeID) = Tmp_ColorArray(VerticeID) ^ m_GammaPrecalc
                                End If
                                arColor(ArrayIndex) = Tmp_ColorArray(VerticeID)
                            Next
                        Else
                            'high-smoothness
                            VerticeID = 0
                            For ArrayIndex = 0 To 2
                                Select Case ArrayIndex
                                    Case 0
                                        VerticeID = m_N3DPoligons(FaceID).IVA
                                    Case 1
                                        VerticeID = m_N3DPoligons(FaceID).IVB
                                    Case 2
                                        VerticeID = m_N3DPoligons(FaceID).IVC
                                End Select
                                m_RenderSession.SetScanLinePoint(m_arP3VectorsTransformation(ArrayIndex), m_arNormalSmoothTransformation(ArrayIndex))
                                Tmp_ColorArray(VerticeID) = objRenderMaterial.Get_SurfaceScanLine(m_RenderSession, arLights)

                                ' esposizione accesa la ottenimento del contrast
                                If Not m_ExposurePrecalc = 1.0F Then Tmp_ColorArray(VerticeID) *= m_ExposurePrecalc
                                ' gamma
                                If Not m_GammaPrecalc = 1.0F Then Tmp_ColorArray(VerticeID) = Tmp_ColorArray(VerticeID) ^ m_GammaPrecalc

                                arColor(ArrayIndex) = Tmp_ColorArray(VerticeID)
                            Next

                        End If

                    End If
                End If

                ' caricamento andreebbe spinto dentro la gonazone
                'Gouraud solo se bColorFill=true allora carica e prepara
                If m_bUseExternalEngine Then
                    ' Colors go from 0..1 to 0..255 before packing.
                    arColor(0) *= 255.0F
                    arColor(1) *= 255.0F
                    arColor(2) *= 255.0F

                    N2D0 = 0
                    N2D1 = 1
                    N2D2 = 2
                    ' Swapping the first and third vertices reverses the winding of the packed
                    ' triangle.
                    If bColorFill Then
                        N2D0 = 2
                        N2D2 = 0
                    End If
                    ' Room for one triangle per face was reserved, so iBuff cannot pass the array
                    ' end.
                    iBuff += 1

                    Gouraud2DTriangle(iBuff).V1X = CInt(arRenderVertices(N2D0).X)
                    Gouraud2DTriangle(iBuff).V1Y = CInt(arRenderVertices(N2D0).Y)
                    Gouraud2DTriangle(iBuff).Z1 = m_arP3VectorsTransformation(N2D0).Z

                    Tmp_ColorChan = CInt(arColor(N2D0).R)
                    If Tmp_ColorChan > 255 Then
                        Tmp_ColorChan = 255
                    ElseIf Tmp_ColorChan < 0 Then
                        Tmp_ColorChan = 0
                    End If
                    Tmp_G = CInt(arColor(N2D0).G)
                    If Tmp_G > 255 Then
                        Tmp_G = 255
                    ElseIf Tmp_G < 0 Then
                        Tmp_G = 0
                    End If
                    Tmp_B = CInt(arColor(N2D0).B)
                    If Tmp_B > 255 Then
                        Tmp_B = 255
                    ElseIf Tmp_B < 0 Then
                        Tmp_B = 0
                    End If
                    ' Packs the color as ARGB with the top byte set to 255. R 300, G 128 and B -5
                    ' clamp to 255, 128 and 0 and pack to &HFFFF8000.
                    Gouraud2DTriangle(iBuff).C1 = -16777216 Or (Tmp_ColorChan << 16) Or (Tmp_G << 8) Or Tmp_B

                    Gouraud2DTriangle(iBuff).V2X = CInt(arRenderVertices(N2D1).X)
                    Gouraud2DTriangle(iBuff).V2Y = CInt(arRenderVertices(N2D1).Y)
                    Gouraud2DTriangle(iBuff).Z2 = m_arP3VectorsTransformation(N2D1).Z
                    Tmp_ColorChan = CInt(arColor(N2D1).R)
                    If Tmp_ColorChan > 255 Then
                        Tmp_ColorChan = 255
                    ElseIf Tmp_ColorChan < 0 Then
                        Tmp_ColorChan = 0
                    End If
                    Tmp_G = CInt(arColor(N2D1).G)
                    If Tmp_G > 255 Then
                        Tmp_G = 255
                    ElseIf Tmp_G < 0 Then
                        Tmp_G = 0
                    End If
                    Tmp_B = CInt(arColor(N2D1).B)
                    If Tmp_B > 255 Then
                        Tmp_B = 255
                    ElseIf Tmp_B < 0 Then
                        Tmp_B = 0
                    End If
                    Gouraud2DTriangle(iBuff).C2 = -16777216 Or (Tmp_ColorChan << 16) Or (Tmp_G << 8) Or Tmp_B

                    Gouraud2DTriangle(iBuff).V3X = CInt(arRenderVertices(N2D2).X)
                    Gouraud2DTriangle(iBuff).V3Y = CInt(arRenderVertices(N2D2).Y)
                    Gouraud2DTriangle(iBuff).Z3 = m_arP3VectorsTransformation(N2D2).Z
                    Tmp_ColorChan = CInt(arColor(N2D2).R)
                    If Tmp_ColorChan > 255 Then
                        Tmp_ColorChan = 255
                    ElseIf Tmp_ColorChan < 0 Then
                        Tmp_ColorChan = 0
                    End If
                    Tmp_G = CInt(arColor(N2D2).G)
                    If Tmp_G > 255 Then
                        Tmp_G = 255
                    ElseIf Tmp_G < 0 Then
                        Tmp_G = 0
                    End If
                    Tmp_B = CInt(arColor(N2D2).B)
                    If Tmp_B > 255 Then
                        Tmp_B = 255
                    ElseIf Tmp_B < 0 Then
                        Tmp_B = 0
                    End If
                    Gouraud2DTriangle(iBuff).C3 = -16777216 Or (Tmp_ColorChan << 16) Or (Tmp_G << 8) Or Tmp_B

                    ' Running depth range over every packed vertex, written back to the viewport
                    ' at the end.
                    If m_MinZ > Gouraud2DTriangle(iBuff).Z1 Then m_MinZ = Gouraud2DTriangle(iBuff).Z1
                    If m_MinZ > Gouraud2DTriangle(iBuff).Z2 Then m_MinZ = Gouraud2DTriangle(iBuff).Z2
                    If m_MinZ > Gouraud2DTriangle(iBuff).Z3 Then m_MinZ = Gouraud2DTriangle(iBuff).Z3
                    If m_MaxZ < Gouraud2DTriangle(iBuff).Z1 Then m_MaxZ = Gouraud2DTriangle(iBuff).Z1
                    If m_MaxZ < Gouraud2DTriangle(iBuff).Z2 Then m_MaxZ = Gouraud2DTriangle(iBuff).Z2
                    If m_MaxZ < Gouraud2DTriangle(iBuff).Z3 Then m_MaxZ = Gouraud2DTriangle(iBuff).Z3

                Else ' rendering on current photo
                    ' Internal path: the screen offset is added and the points are rounded before
                    ' rasterizing.
                    ReDim arRenderVertices2D(2)
                    arRenderVertices2D(0).X = CInt(arRenderVertices(0).X + m_sOffSet2D.X)
                    arRenderVertices2D(1).X = CInt(arRenderVertices(1).X + m_sOffSet2D.X)
                    arRenderVertices2D(2).X = CInt(arRenderVertices(2).X + m_sOffSet2D.X)
                    arRenderVertices2D(0).Y = CInt(arRenderVertices(0).Y + m_sOffSet2D.Y)
                    arRenderVertices2D(1).Y = CInt(arRenderVertices(1).Y + m_sOffSet2D.Y)
                    arRenderVertices2D(2).Y = CInt(arRenderVertices(2).Y + m_sOffSet2D.Y)

                    ' renderizza il poligono
                    Call RenderPoly_Gouraud2(arRenderVertices2D, arColor, bTransparent)

                End If

            End If

        Next FaceID

        ' Packed triangles are appended after those already in the viewport buffer. With 10
        ' already there and iBuff = 4, the buffer grows to 15 entries, and entries 10 to 14
        ' receive the new triangles.
        If m_bUseExternalEngine AndAlso (iBuff > -1) Then
            With objViewPort
                N2D0 = .Gouraud2DTrianglesBuffer.Length
                ReDim Preserve .Gouraud2DTrianglesBuffer(N2D0 - 1 + iBuff + 1)

                Array.Copy(Gouraud2DTriangle, 0, .Gouraud2DTrianglesBuffer, N2D0, (iBuff + 1))

                .MinZ = m_MinZ
                .MaxZ = m_MaxZ

            End With
        End If

    End Sub

    ' Puo' essere che questa funzione non è ottimizzata
    ' per rendering GOURUAD con motore estrno
    Private Sub RenderPoly_Gouraud2(ByVal P2D() As Point2D, ByVal Color() As N3DColor.ColorF, ByVal bTransparent As Boolean)
        ' Fills one triangle row by row, with colors interpolated linearly along the edges and
        ' across each row. A triangle wholly outside the clip area returns early. The whole
        ' triangle gets one depth, the mean camera Z of the vertices left in
        ' m_arP3VectorsTransformation, so Gouraud2 must have transformed this face just before the
        ' call.
        Dim lY, lIndex, P1X, P2X, lEqualPX, lMinY, lMaxY, lMaxZ, larX1, larX2 As Integer
        Dim I As Integer
        Dim fR1, fR2, fG1, fG2, fB1, fB2, fEqualCR, fEqualCG, fEqualCB, dMediumAbsOneUnit As Single
        Dim arPx(2) As Point2D

        arPx = P2D 'extract screen point 2D

        Dim lIndexScreen, tmpIndex As Integer
        Dim AC As Integer '=m_ClipArea
        Dim lYHF As Integer = m_ScreenSize.Y
        Dim ZNew, ZMedium, ZMediumCur As Single
        Dim lDX, lDY, lDZ As Single
        Dim lRDX1, lRDY1, lRDZ1 As Single
        Dim lRDX2, lRDY2, lRDZ2 As Single
        Dim lMinX, lMaxX As Integer

        '// Search minimum and maximum Y values
        lMaxY = -Integer.MaxValue
        lMinY = Integer.MaxValue
        For I = 0 To 2
            If lMinY > arPx(I).Y Then lMinY = arPx(I).Y
            If lMaxY < arPx(I).Y Then lMaxY = arPx(I).Y
        Next

        ' // Verify clipping in Y
        If lMaxY < m_ClipArea.Top Then Exit Sub
        If lMinY > m_ClipArea.Down Then Exit Sub

        ' // Search minimum and maximum X values
        lMinX = Integer.MaxValue
        lMaxX = -Integer.MaxValue
        For I = 0 To 2
            If lMinX > arPx(I).X Then lMinX = arPx(I).X
            If lMaxX < arPx(I).X Then lMaxX = arPx(I).X
        Next

        ' // Verify clipping in X
        If lMaxX < m_ClipArea.Left Then Exit Sub
        If lMinX > m_ClipArea.Right Then Exit Sub

        'Poligono visibile - inizializzazione coordinate della Rasterizzazione
        ZMediumCur = (m_arP3VectorsTransformation(0).Z + m_arP3VectorsTransformation(1).Z + m_arP3VectorsTransformation(2).Z) / 3

        ' Rows are clamped to the clip area. Each row's extent is reset so the edge walkers can
        ' widen it: X1 starts at Integer.MaxValue and X2 at -Integer.MaxValue.
        If lMinY < m_ClipArea.Top Then lMinY = m_ClipArea.Top
        If lMaxY > m_ClipArea.Down Then lMaxY = m_ClipArea.Down
        For I = lMinY To lMaxY
            ScanGouraud2(I).X1 = Integer.MaxValue
            ScanGouraud2(I).X2 = -Integer.MaxValue
        Next

        ' Each edge writes its X and color into every row it crosses, keeping the smallest X as
        ' the left end and the largest as the right end. lMinY tells the walker which row is the
        ' top of the triangle.
        Call ScanLine_Gouraud2(arPx(0).X, arPx(0).Y, Color(0).R, Color(0).G, Color(0).B, _
                               arPx(1).X, arPx(1).Y, Color(1).R, Color(1).G, Color(1).B, _
                               lMinY)
        Call ScanLine_Gouraud2(arPx(1).X, arPx(1).Y, Color(1).R, Color(1).G, Color(1).B, _
                               arPx(2).X, arPx(2).Y, Color(2).R, Color(2).G, Color(2).B, _
                               lMinY)
        Call ScanLine_Gouraud2(arPx(2).X, arPx(2).Y, Color(2).R, Color(2).G, Color(2).B, _
                               arPx(0).X, arPx(0).Y, Color(0).R, Color(0).G, Color(0).B, _
                               lMinY)


        'Draws each orizontal line

        For lY = lMinY To lMaxY
            With ScanGouraud2(lY)
                P1X = .X1
                P2X = .X2
                fR1 = .CR1
                fR2 = .CR2
                fG1 = .CG1
                fG2 = .CG2
                fB1 = .CB1
                fB2 = .CB2
            End With

            ' Byte offset of row lY in the color buffer.
            lIndex = m_XBuffer * lY

            lDX = P2X - P1X
            ' Makes P1X the left end; the colors swap along with it.
            If lDX < 0 Then
                larX1 = P1X
                P1X = P2X
                P2X = larX1

                dMediumAbsOneUnit = fR1
                fR1 = fR2
                fR2 = dMediumAbsOneUnit

                dMediumAbsOneUnit = fG1
                fG1 = fG2
                fG2 = dMediumAbsOneUnit

                dMediumAbsOneUnit = fB1
                fB1 = fB2
                fB2 = dMediumAbsOneUnit

                lDX = P2X - P1X
            End If

            If P1X <= P2X Then
                ' A one-pixel row needs no step; it is skipped when that pixel is outside the clip
                ' area.
                If lDX <> 0 Then
                    lEqualPX = P1X

                    fEqualCR = fR1

                    fEqualCG = fG1

                    fEqualCB = fB1

                    ' Left clip: the start moves to the clip edge and takes the color at that
                    ' point of the original span. For a span from -10 to 10 with red going from 0
                    ' to 1, lDX is 20, the start moves to 0, and red becomes 1 - 1/20 * 10 = 0.5.
                    If P1X < m_ClipArea.Left Then
                        P1X = m_ClipArea.Left

                        fR1 = fR2 - (fR2 - fR1) / lDX * (P2X - P1X)
                        fG1 = fG2 - (fG2 - fG1) / lDX * (P2X - P1X)
                        fB1 = fB2 - (fB2 - fB1) / lDX * (P2X - P1X)
                    End If

                    ' The right clip measures from the saved unclipped start (lEqualPX and the
                    ' fEqual colors), so it is correct whether or not the left end moved.
                    ' Continuing with Right = 5, red at the end is 0 + 1/20 * 15 = 0.75, and the
                    ' step over 0..5 is 0.05 per pixel.
                    If P2X > m_ClipArea.Right Then
                        P2X = m_ClipArea.Right

                        ' si è registrato ul passo di incremente della coordinata x
                        ' questo fornisce i nuovi colorcewnter di poligono ciclato
                        fR2 = fEqualCR + (fR2 - fEqualCR) / lDX * (P2X - lEqualPX)
                        fG2 = fEqualCG + (fG2 - fEqualCG) / lDX * (P2X - lEqualPX)
                        fB2 = fEqualCB + (fB2 - fEqualCB) / lDX * (P2X - lEqualPX)
                    End If

                    If P1X = P2X Then
                        lRDX1 = fR2 - fR1
                        lRDY1 = fG2 - fG1
                        lRDZ1 = fB2 - fB1
                    Else
                        lRDX1 = (fR2 - fR1) / (P2X - P1X)
                        lRDY1 = (fG2 - fG1) / (P2X - P1X)
                        lRDZ1 = (fB2 - fB1) / (P2X - P1X)
                    End If
                Else
                    If P1X < m_ClipArea.Left Then Continue For
                    If P2X > m_ClipArea.Right Then Continue For
                End If

                'Start rasterization with on finestra
                'Draws the single horizontal line

                For lX As Integer = P1X To P2X
                    ' The depth index uses the screen width, while the color index uses the byte
                    ' stride.
                    lIndexScreen = lY * m_ScreenSize.X + lX
                    If m_bColorBuffer Then             'Verify ZBuffer cases if needed

                        ' Transparent faces skip pixels where both X and Y are even, one pixel in
                        ' each 2x2 block, so what lies behind shows through.
                        If Not (bTransparent AndAlso (lX Mod 2 = 0 And lY Mod 2 = 0)) Then
                            Call SetPixelToBuffer(ZMediumCur, lIndexScreen, lX, lIndex, ByteInRangeOneUnit(fR1), ByteInRangeOneUnit(fG1), ByteInRangeOneUnit(fB1))
                        End If

                    ElseIf ZMediumCur > m_ZBuffer(lIndexScreen) And m_TestZBuffer Then
                        ' Depth-only mode records the triangle's depth where it is nearer, when
                        ' depth testing is on.
                        m_ZBuffer(lIndexScreen) = ZMediumCur

                    End If
                    fR1 += lRDX1
                    fG1 += lRDY1
                    fB1 += lRDZ1

                Next lX
            End If
        Next lY

    End Sub

    ''' <summary>
    ''' Walks one edge from its upper vertex to its lower one, a row at a time, stepping X and color
    ''' by fixed amounts per row, and widens each row's left or right end in ScanGouraud2. For a
    ''' horizontal edge only the first endpoint is recorded; the other endpoint comes from the
    ''' adjacent edge.
    ''' </summary>
    Private Sub ScanLine_Gouraud2(ByVal X1 As Integer, ByVal Y1 As Integer, ByVal ColR1 As Single, ByVal ColG1 As Single, ByVal ColB1 As Single, _
                                  ByVal X2 As Integer, ByVal Y2 As Integer, ByVal ColR2 As Single, ByVal ColG2 As Single, ByVal ColB2 As Single, _
                                  ByRef PolyYStart As Integer)
        'Rasterizes a polygonal side
        'X, Y: Coords of first vertex
        Dim dD, rX, rY_, rR, rG, rB, fEqualX, fEqualColR, fEqualColG, fEqualColB As Single
        Dim lLarY, lMinY, lMaxY As Integer
        Dim rT As Single

        ' Orders the endpoints so Y1 is the top row; each color travels with its vertex.
        If Y2 < Y1 Then
            lLarY = Y1
            Y1 = Y2
            Y2 = lLarY

            lLarY = X1
            X1 = X2
            X2 = lLarY

            rT = ColR1
            ColR1 = ColR2
            ColR2 = rT

            rT = ColG1
            ColG1 = ColG2
            ColG2 = rT

            rT = ColB1
            ColB1 = ColB2
            ColB2 = rT
        End If

        rX = X1

        rR = ColR1
        rG = ColG1
        rB = ColB1

        dD = Y2 - Y1
        ' Horizontal edge: the steps are set to the whole differences, but the loop covers a
        ' single row, so only the start values are used.
        If dD = 0.0F Then
            dD = X2 - X1

            fEqualColR = ColR2 - ColR1
            fEqualColG = ColG2 - ColG1
            fEqualColB = ColB2 - ColB1
        Else
            fEqualColR = (ColR2 - ColR1) / dD
            fEqualColG = (ColG2 - ColG1) / dD
            fEqualColB = (ColB2 - ColB1) / dD

            ' Per-row X step: an edge from (0,0) to (10,5) gives dD = 2.
            dD = (X2 - X1) / dD
        End If

        ' An edge starting below the triangle's top row skips its first row, because the edge
        ' ending at the same vertex already covers it. For vertices at rows 0, 5 and 10, edges 0-5
        ' and 0-10 start at row 0, while edge 5-10 starts at row 6.
        If Y1 > PolyYStart Then
            Y1 += 1
            rX = X1 + dD
            rR += fEqualColR
            rG += fEqualColG
            rB += fEqualColB
        End If

        ' Top clip: the values jump forward by the number of rows hidden above the clip area.
        If Y1 < m_ClipArea.Top Then
            lMinY = m_ClipArea.Top
            fEqualX = Abs(Y1 - lMinY)
            rX = X1 + dD * fEqualX
            rR = ColR1 + fEqualColR * fEqualX
            rG = ColG1 + fEqualColG * fEqualX
            rB = ColB1 + fEqualColB * fEqualX
        Else
            lMinY = Y1
        End If

        If Y2 > m_ClipArea.Down Then
            lMaxY = (m_ClipArea.Down)
        Else
            lMaxY = Y2
        End If

        For Y1 = lMinY To lMaxY
            ' X is compared as a Single but stored rounded; the colors stored are those at the
            ' winning X.
            If rX < ScanGouraud2(Y1).X1 Then
                ScanGouraud2(Y1).X1 = CInt(rX)
                ScanGouraud2(Y1).CR1 = rR
                ScanGouraud2(Y1).CG1 = rG
                ScanGouraud2(Y1).CB1 = rB
            End If
            If rX > ScanGouraud2(Y1).X2 Then
                ScanGouraud2(Y1).X2 = CInt(rX)
                ScanGouraud2(Y1).CR2 = rR
                ScanGouraud2(Y1).CG2 = rG
                ScanGouraud2(Y1).CB2 = rB
            End If

            rX += dD
            rR += fEqualColR
            rG += fEqualColG
            rB += fEqualColB
        Next Y1

    End Sub

    '######################################################
    '#############################################################################
    '###################### Phong ################################################
    '#############################################################################
    '######################################################
    Public Overrides Sub Phong(ByRef objInstance As N3DInstance.BaseInstance, _
                                   ByRef objCamera As N3DInstance.BaseCamera, _
                                   ByRef objViewPort As ViewPort, _
                                   ByRef colLights() As N3DInstance.Light)
        ' Per-pixel shading entry point, with the same setup as Gouraud. Each face that passes the
        ' behind-camera and back-face tests, and whose screen box meets the clip area, goes to
        ' RenderPoly_Phong, which interpolates camera-space position and smooth normal across the
        ' triangle and lights every pixel. Every entry of m_N3DPoligons is visited, quad halves
        ' included.
        Dim I As Integer
        Dim arBNDPoint(2) As Single
        Dim B2DIntersect, B2DCliprea As BoundingBox2D
        Dim InstanceColor As Color
        Dim I1 As Integer
        Try
            If m_N3DPoligons.Length <= 0 Then Exit Sub

            ' SET CAMERA SETTINGS
            ' imposta i parametri ottici della camera sulla scena
            m_CameraRender = objCamera
            m_objInstance = objInstance
            m_objMaterial = objInstance.Material
            'dimensioni ottiche dell'oggetto
            'dalla camera all'object trasform
            m_TransformMatrix = objInstance.TransformMatrix
            m_NormalTransformMatrix = objInstance.NormalTransformMatrix
            'misure delviewport requitas to setup the camera parameters
            m_ClipArea = objViewPort.ClipArea
            m_ClipArea.Right -= 1
            m_ClipArea.Down -= 1
            m_XBuffer = objViewPort.XBuffer
            m_ScreenSize = objViewPort.ScreenSize
            m_Buffer = objViewPort.Buffer
            m_ZBuffer = objViewPort.ZBuffer
            m_bColorBuffer = objViewPort.GetBuffer
            m_sOffSet2D = objViewPort.OffSet2D
            m_ABufferAA = objViewPort.ABufferAA
            m_ABuffer = objViewPort.ABuffer
            m_sWeightABuffer = objViewPort.WeightABuffer

            m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
            m_Camera_TypeCamera = m_CameraRender.CameraType

            'dim. ottiche della camera
            'le dimensioni della camera
            m_ExposurePrecalc = 2.0F ^ m_CameraRender.Exposure
            m_GammaPrecalc = 1.0F / Clamp(m_CameraRender.Gamma, 1.0F, 100.0F)
            m_sTransparentWeightABuffer = 1.5259022E-05F / m_sWeightABuffer

            Dim B2D As BoundingBox2D
            B2DCliprea = New BoundingBox2D
            B2DCliprea.XMin = m_ClipArea.Left
            B2DCliprea.YMin = m_ClipArea.Top
            B2DCliprea.XMax = m_ClipArea.Right
            B2DCliprea.YMax = m_ClipArea.Down
            m_Bound2D = BoundingBox.Default

            m_P3Transformed = -1     'usato per indicare se un poligono e' gia stato trasformato (vedi polygon3vectortransformation)

            InstanceColor = objInstance.Color.ToColor(True)

            ' Rows from 0 to the inclusive clip bottom.
            ReDim ScanPhong(m_ClipArea.Down)

            'Draw the poly
            m_P3Transformed = -1     ' imposta a default le trasformazioni per
            ' iniziare il calcolo della traformazione di camera
            'per ogni triangolo

            If objViewPort.SimpleMaterial = True Then
                ' setta il materiale da calcolare a nothing
                'in modo che non viene elaborato
                m_objMaterial = Nothing
            End If

            ' if material is nothing sets default
            If Me.m_objMaterial Is Nothing Then
                m_objMaterial = g_DefaultMaterial
            End If

            ' setta le variabili utilizzate in fase renderizzazione
            ' in fase non di editing
            ' resetta una sola volta per tutti i poligoni e per la stessa
            ' scena
            m_RenderSession.SetScanLineAttributes(m_CameraRender, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

            ' PolyVisibleScanLine runs first and fills the vertices, face normal and smooth
            ' normals. It leaves m_P3Transformed at I, so the projection that follows reuses those
            ' vertices.
            For I = 0 To m_N3DPoligons.Length - 1
                If PolyVisibleScanLine(I) Then
                    'renders phong polygon
                    Polygon3VectorsPerspective(I)
                    B2D = BoundingBox2D.Default
                    For I1 = 0 To 2
                        B2D.AddPoint(CSng(m_arP3VectorsPerspective(I1).X), CSng(m_arP3VectorsPerspective(I1).Y))
                    Next
                    ' Faces whose screen box misses the clip area are not rasterized.
                    If (B2DCliprea.CheckBoxIntersection(B2D)) Then
                        Call RenderPoly_Phong(False, m_arP3VectorsPerspective, m_arP3VectorsTransformation, m_arNormalSmoothTransformation, colLights)
                    End If
                End If
            Next I

            m_CameraRender = Nothing

        Catch ex As Exception
            m_CameraRender = Nothing
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    'used internally by routine public
    Private Sub RenderPoly_Phong(ByVal bTransparent As Boolean, _
                                 ByVal P2D() As Point2D, _
                                 ByVal P3D() As Point3D, _
                                 ByVal NS() As Point3D, _
                                 ByRef arLights() As N3DInstance.Light)
        ' Rasterizes one triangle with per-pixel lighting. The ends of each row carry camera-space
        ' position and normal, and both step linearly in screen X across the row; depth is the
        ' interpolated camera Z, without perspective correction. Each pixel that passes the depth
        ' test sets the session point, asks the material for a color, applies exposure and gamma,
        ' and writes bytes or ABuffer.
        Dim HIScreen As Integer
        Dim SingleColor As N3DColor.ColorF = N3DColor.ColorF.Zero
        Dim forIndex, tmpIndex As Integer
        Dim arPx(2) As Point2D

        Dim lI, lIndex, P2DX, P2DX1, LOFar, larX1 As Integer
        Dim f_N2X, f_N1X, f_N2Y, f_N1Y, f_N2Z, f_N1Z, f_P2X, f_P1X, f_P2Y, f_P1Y, f_P2Z, f_P1Z As Single
        Dim arP3D(2), arPNS(2) As Point3D
        Dim lDX As Single
        Dim NRZ As N3DColor.ColorF
        Dim dDMediumAbsOneUnit, fDMedium As Single
        Dim NHSX, NHSY, NHSZ As Single ' normale di partenza della linea
        Dim sPX1, sPY1, sPZ1 As Single ' punto di partenza della linea
        Dim NXX1, NXY1, NXZ1 As Single ' incremento del punto
        Dim CNX1, CNY1, CNZ1 As Single ' incremento della normale

        Dim iYMin As Integer = Integer.MaxValue
        Dim iYMax As Integer = -Integer.MaxValue

        'Search Minimum and Maximum Y values
        For forIndex = 0 To 2
            If iYMin > P2D(forIndex).Y Then iYMin = P2D(forIndex).Y
            If iYMax < P2D(forIndex).Y Then iYMax = P2D(forIndex).Y
        Next

        'Verify clipping in Y
        If iYMax < m_ClipArea.Top Then Exit Sub
        If iYMin > m_ClipArea.Down Then Exit Sub

        Dim iXMin As Integer = Integer.MaxValue
        Dim iXMax As Integer = -Integer.MaxValue

        For forIndex = 0 To 2
            If iXMin > P2D(forIndex).X Then iXMin = P2D(forIndex).X
            If iXMax < P2D(forIndex).X Then iXMax = P2D(forIndex).X
        Next

        'Verify clipping in X
        If iXMax < m_ClipArea.Left Then Exit Sub
        If iXMin > m_ClipArea.Right Then Exit Sub

        'Poligono visibile - inizializzazione coordinate della Rasterizzazione
        ReDim arPNS(2)
        arPNS = NS
        ReDim arP3D(2)
        arP3D = P3D

        If iYMin < m_ClipArea.Top Then iYMin = m_ClipArea.Top
        If iYMax > m_ClipArea.Down Then iYMax = m_ClipArea.Down

        ' Resets the row extents, as in RenderPoly_Gouraud2.
        For forIndex = iYMin To iYMax
            ScanPhong(forIndex).X1 = Integer.MaxValue
            ScanPhong(forIndex).X2 = -Integer.MaxValue
        Next

        ' The three edges fill ScanPhong with the ends of each row; iYMin marks the clamped top
        ' row.
        Call ScanLine_Phong(P2D(0).X, P2D(0).Y, _
                            arP3D(0).X, arP3D(0).Y, arP3D(0).Z, _
                            arPNS(0).X, arPNS(0).Y, arPNS(0).Z, _
                            P2D(1).X, P2D(1).Y, _
                            arP3D(1).X, arP3D(1).Y, arP3D(1).Z, _
                            arPNS(1).X, arPNS(1).Y, arPNS(1).Z, _
                            iYMin)
        Call ScanLine_Phong(P2D(1).X, P2D(1).Y, _
                            arP3D(1).X, arP3D(1).Y, arP3D(1).Z, _
                            arPNS(1).X, arPNS(1).Y, arPNS(1).Z, _
                            P2D(2).X, P2D(2).Y, _
                            arP3D(2).X, arP3D(2).Y, arP3D(2).Z, _
                            arPNS(2).X, arPNS(2).Y, arPNS(2).Z, _
                            iYMin)
        Call ScanLine_Phong(P2D(2).X, P2D(2).Y, _
                            arP3D(2).X, arP3D(2).Y, arP3D(2).Z, _
                            arPNS(2).X, arPNS(2).Y, arPNS(2).Z, _
                            P2D(0).X, P2D(0).Y, _
                            arP3D(0).X, arP3D(0).Y, arP3D(0).Z, _
                            arPNS(0).X, arPNS(0).Y, arPNS(0).Z, _
                            iYMin)

        'Draws each orizontal line
        For HIScreen = iYMin To iYMax
            With ScanPhong(HIScreen)
                P2DX = .X1
                P2DX1 = .X2
                f_N1X = .N1X
                f_N1Y = .N1Y
                f_N1Z = .N1Z
                f_N2X = .N2X
                f_N2Y = .N2Y
                f_N2Z = .N2Z
                f_P1X = .P1X
                f_P1Y = .P1Y
                f_P1Z = .P1Z
                f_P2X = .P2X
                f_P2Y = .P2Y
                f_P2Z = .P2Z
            End With
            'Search out cases of triangle boundary of screen
            lIndex = m_XBuffer * HIScreen

            ' Puts the left end first; normals and positions swap along with it.
            lDX = P2DX1 - P2DX
            If lDX < 0 Then
                larX1 = P2DX

                P2DX = P2DX1
                P2DX1 = larX1

                dDMediumAbsOneUnit = f_N1X
                f_N1X = f_N2X
                f_N2X = dDMediumAbsOneUnit

                dDMediumAbsOneUnit = f_N1Y
                f_N1Y = f_N2Y
                f_N2Y = dDMediumAbsOneUnit

                dDMediumAbsOneUnit = f_N1Z
                f_N1Z = f_N2Z
                f_N2Z = dDMediumAbsOneUnit

                dDMediumAbsOneUnit = f_P1X
                f_P1X = f_P2X
                f_P2X = dDMediumAbsOneUnit

                dDMediumAbsOneUnit = f_P1Y
                f_P1Y = f_P2Y
                f_P2Y = dDMediumAbsOneUnit

                dDMediumAbsOneUnit = f_P1Z
                f_P1Z = f_P2Z
                f_P2Z = dDMediumAbsOneUnit

                lDX = P2DX1 - P2DX
            End If

            If P2DX <= P2DX1 Then
                'Calculates orizontal differential for pono
                If lDX <> 0 Then
                    LOFar = P2DX
                    NHSX = f_N1X
                    NHSY = f_N1Y
                    NHSZ = f_N1Z
                    sPX1 = f_P1X
                    sPY1 = f_P1Y
                    sPZ1 = f_P1Z

                    ' Left clip: fDMedium is the fraction of the span that is kept, measured from
                    ' the right end, and position and normal at the new start are interpolated
                    ' back from the right. For a span 0..20 with Left = 5, the fraction is 15/20 =
                    ' 0.75, so Z going from -10 to -30 becomes -30 - (-20 * 0.75) = -15 at the new
                    ' start.
                    If P2DX < m_ClipArea.Left Then
                        P2DX = m_ClipArea.Left

                        fDMedium = (P2DX1 - P2DX) / lDX
                        f_N1X = f_N2X - (f_N2X - f_N1X) * fDMedium
                        f_N1Y = f_N2Y - (f_N2Y - f_N1Y) * fDMedium
                        f_N1Z = f_N2Z - (f_N2Z - f_N1Z) * fDMedium
                        f_P1X = f_P2X - (f_P2X - f_P1X) * fDMedium
                        f_P1Y = f_P2Y - (f_P2Y - f_P1Y) * fDMedium
                        f_P1Z = f_P2Z - (f_P2Z - f_P1Z) * fDMedium
                    End If

                    ' The right clip measures from the saved unclipped start (LOFar and the saved
                    ' start values).
                    If P2DX1 > m_ClipArea.Right Then
                        P2DX1 = m_ClipArea.Right

                        fDMedium = (P2DX1 - LOFar) / lDX
                        f_N2X = NHSX + (f_N2X - NHSX) * fDMedium
                        f_N2Y = NHSY + (f_N2Y - NHSY) * fDMedium
                        f_N2Z = NHSZ + (f_N2Z - NHSZ) * fDMedium
                        f_P2X = sPX1 + (f_P2X - sPX1) * fDMedium
                        f_P2Y = sPY1 + (f_P2Y - sPY1) * fDMedium
                        f_P2Z = sPZ1 + (f_P2Z - sPZ1) * fDMedium
                    End If

                    ' Per-pixel steps; a one-pixel span takes the whole difference.
                    If P2DX = P2DX1 Then
                        CNX1 = f_N2X - f_N1X
                        CNY1 = f_N2Y - f_N1Y
                        CNZ1 = f_N2Z - f_N1Z

                        NXX1 = f_P2X - f_P1X
                        NXY1 = f_P2Y - f_P1Y
                        NXZ1 = f_P2Z - f_P1Z
                    Else
                        dDMediumAbsOneUnit = 1.0F / (P2DX1 - P2DX)
                        CNX1 = (f_N2X - f_N1X) * dDMediumAbsOneUnit
                        CNY1 = (f_N2Y - f_N1Y) * dDMediumAbsOneUnit
                        CNZ1 = (f_N2Z - f_N1Z) * dDMediumAbsOneUnit

                        NXX1 = (f_P2X - f_P1X) * dDMediumAbsOneUnit
                        NXY1 = (f_P2Y - f_P1Y) * dDMediumAbsOneUnit
                        NXZ1 = (f_P2Z - f_P1Z) * dDMediumAbsOneUnit
                    End If
                Else
                    'Evita le faccie in linea di pixel
                    'in quella attigua fortemente compromettendo il rendering
                    If P2DX < m_ClipArea.Left Then
                        Continue For
                    End If
                    If P2DX1 > m_ClipArea.Right Then
                        Continue For
                    End If
                End If

                'Start rasterization with on finestra
                'Draws the single horizontal line

                For HLightIndex As Integer = P2DX To P2DX1
                    'Astraction pixel on finestra
                    tmpIndex = HIScreen * m_ScreenSize.X + HLightIndex
                    ' A transparent pixel is accepted when its depth is more than 40 above the
                    ' transparent depth buffer and above the opaque one, or always when depth
                    ' testing is off. Only the transparent buffer is updated, so the opaque depth
                    ' still describes the surface behind.
                    If bTransparent Then
                        'read the z-buffer value of possible transparency
                        If (ZBufferTest(f_P1Z, m_ZBufferTransparent(tmpIndex)) And f_P1Z > m_ZBuffer(tmpIndex)) Or _
                            Not m_TestZBuffer Then
                            If m_TestZBuffer Then
                                m_ZBufferTransparent(tmpIndex) = f_P1Z
                            End If

                            If m_bColorBuffer Then
                                lI = (HLightIndex * 3) + lIndex

                                If m_ABufferAA Then
                                    ' Reads back the color already in the buffer, in BGR order, as
                                    ' 0..1 values.
                                    SingleColor.R = m_ABuffer(lI + 2) * m_sTransparentWeightABuffer
                                    SingleColor.G = m_ABuffer(lI + 1) * m_sTransparentWeightABuffer
                                    SingleColor.B = m_ABuffer(lI) * m_sTransparentWeightABuffer
                                Else
                                    SingleColor.R = m_Buffer(lI + 2) * 0.003921568F
                                    SingleColor.G = m_Buffer(lI + 1) * 0.003921568F
                                    SingleColor.B = m_Buffer(lI) * 0.003921568F
                                End If

                                'Camera colored model
                                m_RenderSession.SetScanLinePoint(New Point3D(f_P1X, f_P1Y, f_P1Z), _
                                                                     New Point3D(f_N1X, f_N1Y, f_N1Z))

                                ' Gamma and exposure are undone on the background color, so the
                                ' material combines it with values that do not yet include them;
                                ' both are reapplied to the result. With a gamma exponent of 0.5,
                                ' a stored 0.5 becomes 0.25 before blending.
                                If Not m_GammaPrecalc = 1.0F Then SingleColor = SingleColor ^ (1 / m_GammaPrecalc)
                                'esposizione immagine precedente
                                If Not m_ExposurePrecalc = 1.0F Then SingleColor /= m_ExposurePrecalc

                                ' The opaque depth at this pixel is passed to the material
                                ' together with the background color.
                                NRZ = m_RenderSession.Material.Get_SurfaceScanLineTransparent(m_RenderSession, m_ZBuffer(tmpIndex), SingleColor, arLights)
                                ' esposizione
                                If Not m_ExposurePrecalc = 1.0F Then NRZ *= m_ExposurePrecalc
                                ' gamma
                                If Not m_GammaPrecalc = 1.0F Then NRZ = NRZ ^ m_GammaPrecalc

                                If m_ABufferAA Then
                                    'ATENZIONE: -------------------------------------
                                    'questa funzione scambia i colori del bmp ed imposta il valore 255 all'Alfa
                                    NRZ.ToABuffer(m_ABuffer, m_sWeightABuffer, lI)
                                Else
                                    NRZ.ToBMPBuffer(m_Buffer, lI)
                                End If
                            End If        ' set pixel destination color
                        End If
                    ElseIf f_P1Z > m_ZBuffer(tmpIndex) Or _
                        Not m_TestZBuffer Then

                        ' Opaque pixel: the nearer one wins, larger Z being nearer.
                        If m_TestZBuffer Then
                            m_ZBuffer(tmpIndex) = f_P1Z
                        End If

                        If m_bColorBuffer Then
                            m_RenderSession.SetScanLinePoint(New Point3D(f_P1X, f_P1Y, f_P1Z), _
                                                                 New Point3D(f_N1X, f_N1Y, f_N1Z))

                            NRZ = m_RenderSession.Material.Get_SurfaceScanLine(m_RenderSession, arLights)

                            ' esposizione
                            If Not m_ExposurePrecalc = 1.0F Then NRZ *= m_ExposurePrecalc
                            ' gamma
                            If Not m_GammaPrecalc = 1.0F Then NRZ = NRZ ^ m_GammaPrecalc

                            If m_ABufferAA Then
                                'ATENZIONE: -------------------------------------
                                'questa funzione scambia i colori del bmp ed imposta il valore 255 all'Alfa
                                NRZ.ToABuffer(m_ABuffer, m_sWeightABuffer, (HLightIndex * 3) + lIndex)
                            Else
                                NRZ.ToBMPBuffer(m_Buffer, (HLightIndex * 3) + lIndex)
                            End If
                        End If        ' set pixel destination color

                    End If        ' end controlla se il vettore è interesecabile piazzando il pixel

                    ' il gradiente è visto come dislocazione triangolare
                    f_N1X += CNX1
                    f_N1Y += CNY1
                    f_N1Z += CNZ1

                    f_P1X += NXX1
                    f_P1Y += NXY1
                    f_P1Z += NXZ1

                Next HLightIndex
            End If
        Next HIScreen
    End Sub


    ' confronta se ZBUFFER e ZBUFFERPRECEDENTE sono falsi
    Private Function ZBufferTest(ByVal ZValue As Single, _
                                 ByVal ZBuffer As Single) As Boolean
        ' True when ZValue exceeds the stored depth by more than 40: with 100 stored, 141 passes
        ' and 140 does not. A transparent pixel within 40 of one already drawn there is therefore
        ' not drawn.
        ZBufferTest = (ZValue > ZBuffer + 40.0F)
    End Function

    ''' <summary>
    ''' Edge walker for the Phong path. Like ScanLine_Gouraud2, it steps screen X, camera-space
    ''' position and normal once per row and records them at the row's left or right end in
    ''' ScanPhong.
    ''' </summary>
    Private Sub ScanLine_Phong(ByVal X1 As Integer, ByVal Y1 As Integer, _
                                     ByVal Pnt1X As Single, ByVal Pnt1Y As Single, ByVal Pnt1Z As Single, _
                                     ByVal Nor1X As Single, ByVal Nor1Y As Single, ByVal Nor1Z As Single, _
                                     ByVal X2 As Integer, ByVal Y2 As Integer, _
                                     ByVal Pnt2X As Single, ByVal Pnt2Y As Single, ByVal Pnt2Z As Single, _
                                     ByVal Nor2X As Single, ByVal Nor2Y As Single, ByVal Nor2Z As Single, _
                                     ByRef PolyYStart As Integer)
        'Rasterizes a polygonal side
        'X1, Y1:
        '    Coordinates of first vertex
        Dim I As Integer
        Dim lCV2, lCV1, lLarX1, lMinY, lMaxY As Integer
        Dim dDMediumAbsOneUnit, rX As Single
        Dim rNXT, rNYT, rNZT, rPXT, rPYT, rPZT, rPX, rPY, rPZ, rNX, rNY, rNZ As Single
        Dim fFLT As Single
        Dim rT As Single
        Dim rProgX As Single

        'Line where y1 > y2 are reversed
        If Y2 < Y1 Then
            lCV1 = Y1
            Y1 = Y2
            Y2 = lCV1

            lCV1 = X1
            X1 = X2
            X2 = lCV1

            rT = Nor1X
            Nor1X = Nor2X
            Nor2X = rT

            rT = Nor1Y
            Nor1Y = Nor2Y
            Nor2Y = rT

            rT = Nor1Z
            Nor1Z = Nor2Z
            Nor2Z = rT

            rT = Pnt1X
            Pnt1X = Pnt2X
            Pnt2X = rT

            rT = Pnt1Y
            Pnt1Y = Pnt2Y
            Pnt2Y = rT

            rT = Pnt1Z
            Pnt1Z = Pnt2Z
            Pnt2Z = rT
        End If

        rX = X1

        rNX = Nor1X
        rNY = Nor1Y
        rNZ = Nor1Z
        rPX = Pnt1X
        rPY = Pnt1Y
        rPZ = Pnt1Z

        'calcola la tangente dei punti di intersezione del poligono
        dDMediumAbsOneUnit = Y2 - Y1
        ' Horizontal edge: the whole differences are used, though only the start values reach the
        ' single row.
        If dDMediumAbsOneUnit = 0.0F Then

            rNXT = Nor2X - Nor1X
            rNYT = Nor2Y - Nor1Y
            rNZT = Nor2Z - Nor1Z

            rPXT = Pnt2X - Pnt1X
            rPYT = Pnt2Y - Pnt1Y
            rPZT = Pnt2Z - Pnt1Z

            rProgX = X2 - X1
        Else
            dDMediumAbsOneUnit = 1.0F / dDMediumAbsOneUnit

            rNXT = (Nor2X - Nor1X) * dDMediumAbsOneUnit
            rNYT = (Nor2Y - Nor1Y) * dDMediumAbsOneUnit
            rNZT = (Nor2Z - Nor1Z) * dDMediumAbsOneUnit

            rPXT = (Pnt2X - Pnt1X) * dDMediumAbsOneUnit
            rPYT = (Pnt2Y - Pnt1Y) * dDMediumAbsOneUnit
            rPZT = (Pnt2Z - Pnt1Z) * dDMediumAbsOneUnit

            rProgX = (X2 - X1) * dDMediumAbsOneUnit
        End If

        ' Skips the first row of edges that start below the triangle's top row, as in
        ' ScanLine_Gouraud2.
        If Y1 > PolyYStart Then
            Y1 += 1
            rX = X1 + rProgX

            rNX += rNXT
            rNY += rNYT
            rNZ += rNZT

            rPX += rPXT
            rPY += rPYT
            rPZ += rPZT
        End If

        ' The top clip advances from the current values, so a row already skipped is counted only
        ' once. An edge starting at row -3 with Top = 0 advances three steps in total.
        If Y1 < m_ClipArea.Top Then
            lMinY = m_ClipArea.Top
            fFLT = Abs(Y1 - lMinY)
            rX += rProgX * fFLT

            rNX += rNXT * fFLT
            rNY += rNYT * fFLT
            rNZ += rNZT * fFLT

            rPX += rPXT * fFLT
            rPY += rPYT * fFLT
            rPZ += rPZT * fFLT
        Else
            lMinY = Y1
        End If

        If Y2 > m_ClipArea.Down Then
            lMaxY = m_ClipArea.Down
        Else
            lMaxY = Y2
        End If

        For I = lMinY To lMaxY
            If rX < ScanPhong(I).X1 Then
                'viene impostalo il minimo colore della scansione triangoare
                ScanPhong(I).set_Values1(CInt(rX), rNX, rNY, rNZ, rPX, rPY, rPZ)
            End If
            If rX > ScanPhong(I).X2 Then
                'viene impostalo il maximo colore della scansione triangoare
                ScanPhong(I).set_Values2(CInt(rX), rNX, rNY, rNZ, rPX, rPY, rPZ)
            End If

            rX += rProgX
            rNX += rNXT
            rNY += rNYT
            rNZ += rNZT

            rPX += rPXT
            rPY += rPYT
            rPZ += rPZT
        Next I
    End Sub

    '#############################################################################
    '#############################################################################
    '###################### ScanLine #############################################
    '#############################################################################
    '#############################################################################

    Public Sub GetScanLine(ByRef objInstance As N3DInstance.BaseInstance, _
                           ByRef objCamera As N3DInstance.BaseCamera, _
                           ByRef objViewPort As ViewPort, _
                           ByRef colLights As N3DInstance.Light())

        ' Alternate per-pixel entry point, with the same setup and culling as Phong but without
        ' the clip-box check. It rasterizes through RenderPoly_ScanLine, which keeps all eight
        ' interpolated values of a row in one array.
        Dim arBNDPoint(2) As Single
        Dim B2DIntersect, B2DCliprea As BoundingBox2D

        Dim I As Integer
        Dim InstanceColor As Color
        Dim I1 As Integer
        Dim B2D As BoundingBox2D
        Dim tmpMatColor As N3DColor.ColorF

        Try
            If m_N3DPoligons.Length <= 0 Then Exit Sub

            ' SET CAMERA SETTINGS
            ' imposta i parametri ottici della camera sulla scena
            m_CameraRender = objCamera
            m_objInstance = objInstance
            m_objMaterial = objInstance.Material
            'dimensioni ottiche dell'oggetto
            'dalla camera all'object trasform
            m_TransformMatrix = objInstance.TransformMatrix
            m_NormalTransformMatrix = objInstance.NormalTransformMatrix
            'misure delviewport requitas to setup the camera parameters
            m_ClipArea = objViewPort.ClipArea
            m_ClipArea.Right -= 1
            m_ClipArea.Down -= 1
            m_XBuffer = objViewPort.XBuffer
            m_ScreenSize = objViewPort.ScreenSize
            m_Buffer = objViewPort.Buffer
            m_ZBuffer = objViewPort.ZBuffer
            m_bColorBuffer = objViewPort.GetBuffer
            m_sOffSet2D = objViewPort.OffSet2D
            m_ABufferAA = objViewPort.ABufferAA
            m_ABuffer = objViewPort.ABuffer
            m_sWeightABuffer = objViewPort.WeightABuffer

            m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
            m_Camera_TypeCamera = m_CameraRender.CameraType

            'dim. ottiche della camera
            'le dimensioni della camera
            m_ExposurePrecalc = 2.0F ^ m_CameraRender.Exposure
            m_GammaPrecalc = 1.0F / Clamp(m_CameraRender.Gamma, 1.0F, 100.0F)
            m_sTransparentWeightABuffer = 1.5259022E-05F / m_sWeightABuffer

            'Poligon
            ' ottiene la Bound 2D Massima dove
            ' gli oggetti dieengono visibili
            m_Bound2D = BoundingBox.Default

            m_P3Transformed = -1     'usato per indicare se un poligono e' gia stato trasformato (vedi polygon3vectortransformation)

            InstanceColor = objInstance.Color.ToColor(True)

            ReDim ScanPhong(m_ClipArea.Down)

            'Draw the poly
            m_P3Transformed = -1     ' imposta a default le trasformazioni per
            ' iniziare il calcolo della traformazione di camera
            'per ogni triangolo

            If objViewPort.SimpleMaterial = True Then
                ' setta il materiale da calcolare a nothing
                'in modo che non viene elaborato
                m_objMaterial = Nothing
            End If

            ' if material is nothing sets default
            If Me.m_objMaterial Is Nothing Then
                m_objMaterial = g_DefaultMaterial
            End If

            ' setta le variabili utilizzate in fase renderizzazione
            ' in fase non di editing
            ' resetta una sola volta per tutti i poligoni e per la stessa
            ' scena
            m_RenderSession.SetScanLineAttributes(m_CameraRender, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

            For I = 0 To m_N3DPoligons.Length - 1
                If PolyVisibleScanLine(I) Then
                    'renders phong polygon
                    Polygon3VectorsPerspective(I)
                    Call RenderPoly_ScanLine(False, m_arP3VectorsPerspective, m_arP3VectorsTransformation, m_arNormalSmoothTransformation, colLights)
                End If
            Next I

            m_CameraRender = Nothing

        Catch ex As Exception
            m_CameraRender = Nothing
            Throw New N3DException.Exception(ex)
        End Try
    End Sub


    Private Sub RenderPoly_ScanLine(ByVal bTransparent As Boolean, _
                                    ByVal P2D() As Point2D, _
                                    ByVal P3D() As Point3D, _
                                    ByVal NS() As Point3D, _
                                    ByRef arLights() As N3DInstance.Light)

        ' Per-pixel shading of one triangle using generic arrays. ElemParam(attribute, vertex)
        ' holds screen X and Y, camera-space position and smooth normal for the three corners.
        ' ArrayScanLine(row, attribute, slot) holds, for each row, the left value (slot 0), the
        ' right value (slot 1) and the per-pixel step (slot 2). The pixel loop reads slot 0 and
        ' advances it by slot 2.
        Dim HIScreen As Integer
        Dim SingleColor As N3DColor.ColorF = N3DColor.ColorF.Zero
        Dim fNZMediumModulo As N3DColor.ColorF
        Dim fZMediumModulo As Single
        Dim forIndex, tmpIndex As Integer
        Dim arPx(2) As Point2D

        Dim lI, lIndex, lZMod, HIPolyN1, lMinY, lMinX, lY, lX As Integer
        Dim lMaxY, lMaxX, larX1, larX2, LOFar, HIFar, lb, lC, lIndex1, lIndex3 As Integer
        Dim f_NX, f_NY, f_NZ, f_PX, f_PY, f_PZ As Single
        Dim arP3D(2), arPNS(2) As Point3D
        Dim Poly4NIndex(2) As Integer
        Dim ArrayScanLineVariables2D As Array
        Dim NRS() As Point3D
        Dim ArrayScanLine(,,) As Single
        Dim ElemParam(,) As Single
        Dim NRZ As N3DColor.ColorF
        Dim arNormale3(0) As Point3D

        Dim iYMin As Integer = Integer.MaxValue
        Dim iYMax As Integer = -Integer.MaxValue

        'Search Minimum and Maximum Y values
        For forIndex = 0 To 2
            If iYMin > P2D(forIndex).Y Then iYMin = P2D(forIndex).Y
            If iYMax < P2D(forIndex).Y Then iYMax = P2D(forIndex).Y
        Next

        'Verify clipping in Y
        If iYMax < m_ClipArea.Top Then Exit Sub
        If iYMin > m_ClipArea.Down Then Exit Sub

        Dim iXMin As Integer = Integer.MaxValue
        Dim iXMax As Integer = -Integer.MaxValue

        For forIndex = 0 To 2
            If iXMin > P2D(forIndex).X Then iXMin = P2D(forIndex).X
            If iXMax < P2D(forIndex).X Then iXMax = P2D(forIndex).X
        Next

        'Verify clipping in X
        If iXMax < m_ClipArea.Left Then Exit Sub
        If iXMin > m_ClipArea.Right Then Exit Sub

        'Poligono visibile - inizializzazione coordinate della Rasterizzazione
        ReDim arPNS(2)
        arPNS = NS
        ReDim arP3D(2)
        arP3D = P3D

        If iYMin < m_ClipArea.Top Then iYMin = m_ClipArea.Top
        If iYMax > m_ClipArea.Down Then iYMax = m_ClipArea.Down

        ' The row dimension runs from 0 to iYMax, but only rows iYMin to iYMax are used.
        ReDim ArrayScanLine(iYMax, 7, 2)

        For HIScreen = iYMin To iYMax
            ArrayScanLine(HIScreen, 0, 0) = Integer.MaxValue
            ArrayScanLine(HIScreen, 0, 1) = -Integer.MaxValue
        Next

        ' parametri dei vertici: X, Y schermo, punto, normale
        ReDim ElemParam(7, 3)
        ' Column 3 of ElemParam is scratch space where ScanLine_Array stores the per-row steps of
        ' the current edge.
        For lI = 0 To 2
            ElemParam(0, lI) = P2D(lI).X
            ElemParam(1, lI) = P2D(lI).Y
            ElemParam(2, lI) = arP3D(lI).X
            ElemParam(3, lI) = arP3D(lI).Y
            ElemParam(4, lI) = arP3D(lI).Z
            ElemParam(5, lI) = arPNS(lI).X
            ElemParam(6, lI) = arPNS(lI).Y
            ElemParam(7, lI) = arPNS(lI).Z
        Next

        ' ScanLine_Array takes the arrays ByVal, but arrays are references, so its writes land in
        ' ElemParam and ArrayScanLine here.
        Call ScanLine_Array(ElemParam, 8, ArrayScanLine, iYMax, 0, 1, iYMin)
        Call ScanLine_Array(ElemParam, 8, ArrayScanLine, iYMax, 1, 2, iYMin)
        Call ScanLine_Array(ElemParam, 8, ArrayScanLine, iYMax, 2, 0, iYMin)

        'Draws each orizontal line
        For HIScreen = iYMin To iYMax
            'Search out cases of triangle boundary of screen
            'Calculates orizontal differential for pono

            For lY = 0 To 7
                ' Slot 2 first receives right minus left for all eight values.
                ArrayScanLine(HIScreen, lY, 2) = ArrayScanLine(HIScreen, lY, 1) - ArrayScanLine(HIScreen, lY, 0)
            Next

            lIndex = m_XBuffer * HIScreen

            ' A span running right to left has its ends swapped and its differences negated.
            If ArrayScanLine(HIScreen, 0, 2) < 0 Then
                'change X1 X2
                For lY = 0 To 7
                    Swap(ArrayScanLine(HIScreen, lY, 0), ArrayScanLine(HIScreen, lY, 1))
                    ArrayScanLine(HIScreen, lY, 2) = -ArrayScanLine(HIScreen, lY, 2)
                Next
            End If


            ' The differences become per-pixel steps: slot (0,2) is replaced by 1 / width, and
            ' every other difference is multiplied by it. Width 4 with Z going from -10 to -14
            ' gives a Z step of -1.
            If ArrayScanLine(HIScreen, 0, 2) <> 0 Then
                If ArrayScanLine(HIScreen, 0, 2) <> 0 Then
                    'differential
                    ArrayScanLine(HIScreen, 0, 2) = 1.0F / ArrayScanLine(HIScreen, 0, 2)
                    For lY = 1 To 7
                        ArrayScanLine(HIScreen, lY, 2) = ArrayScanLine(HIScreen, lY, 2) * ArrayScanLine(HIScreen, 0, 2)
                    Next
                End If
            Else
                If lb < m_ClipArea.Left Then
                    Continue For
                End If
                If lC > m_ClipArea.Right Then
                    Continue For
                End If
            End If

            'Start rasterization with on finestra
            'Draws the single horizontal line
            For HLightIndex As Integer = CInt(ArrayScanLine(HIScreen, 0, 0)) To _
                                            CInt(ArrayScanLine(HIScreen, 0, 1))

                ' The loop bounds were read once from the row ends; the values themselves come
                ' from slot 0 as it advances.
                f_PX = ArrayScanLine(HIScreen, 2, 0)
                f_PY = ArrayScanLine(HIScreen, 3, 0)
                f_PZ = ArrayScanLine(HIScreen, 4, 0)
                f_NX = ArrayScanLine(HIScreen, 5, 0)
                f_NY = ArrayScanLine(HIScreen, 6, 0)
                f_NZ = ArrayScanLine(HIScreen, 7, 0)
                'Astraction pixel on finestra
                tmpIndex = HIScreen * m_ScreenSize.X + HLightIndex

                ' Transparent and opaque pixels follow the same rules as in RenderPoly_Phong.
                If bTransparent Then
                    'read the z-buffer value of possible transparency
                    If (ZBufferTest(f_PZ, m_ZBufferTransparent(tmpIndex)) And f_PZ > m_ZBuffer(tmpIndex)) Or _
                        Not m_TestZBuffer Then
                        If m_TestZBuffer Then
                            m_ZBufferTransparent(tmpIndex) = f_PZ
                        End If

                        If m_bColorBuffer Then
                            lI = (HLightIndex * 3) + lIndex

                            If m_ABufferAA Then
                                SingleColor.R = m_ABuffer(lI + 2) * m_sTransparentWeightABuffer
                                SingleColor.G = m_ABuffer(lI + 1) * m_sTransparentWeightABuffer
                                SingleColor.B = m_ABuffer(lI) * m_sTransparentWeightABuffer
                            Else
                                SingleColor.R = m_Buffer(lI + 2) * 0.003921568F
                                SingleColor.G = m_Buffer(lI + 1) * 0.003921568F
                                SingleColor.B = m_Buffer(lI) * 0.003921568F
                            End If

                            'Camera colored model
                            m_RenderSession.SetScanLinePoint(New Point3D(f_PX, f_PY, f_PZ), _
                                                                     New Point3D(f_NX, f_NY, f_NZ))

                            If Not m_GammaPrecalc = 1.0F Then SingleColor = SingleColor ^ (1 / m_GammaPrecalc)
                            'esposizione immagine precedente
                            If Not m_ExposurePrecalc = 1.0F Then SingleColor /= m_ExposurePrecalc

                            NRZ = m_RenderSession.Material.Get_SurfaceScanLineTransparent(m_RenderSession, m_ZBuffer(tmpIndex), SingleColor, arLights)
                            ' esposizione
                            If Not m_ExposurePrecalc = 1.0F Then NRZ *= m_ExposurePrecalc
                            ' gamma
                            If Not m_GammaPrecalc = 1.0F Then NRZ = NRZ ^ m_GammaPrecalc

                            If m_ABufferAA Then
                                'ATENZIONE: -------------------------------------
                                'questa funzione scambia i colori del bmp ed imposta il valore 255 all'Alfa
                                NRZ.ToABuffer(m_ABuffer, m_sWeightABuffer, lI)
                            Else
                                NRZ.ToBMPBuffer(m_Buffer, lI)
                            End If
                        End If        ' set pixel destination color
                    End If
                ElseIf f_PZ > m_ZBuffer(tmpIndex) Or _
                    Not m_TestZBuffer Then

                    If m_TestZBuffer Then
                        m_ZBuffer(tmpIndex) = f_PZ
                    End If

                    If m_bColorBuffer Then

                        m_RenderSession.SetScanLinePoint(New Point3D(f_PX, f_PY, f_PZ), _
                                                             New Point3D(f_NX, f_NY, f_NZ))

                        NRZ = m_RenderSession.Material.Get_SurfaceScanLine(m_RenderSession, arLights)

                        ' esposizione
                        If Not m_ExposurePrecalc = 1.0F Then NRZ *= m_ExposurePrecalc
                        ' gamma
                        If Not m_GammaPrecalc = 1.0F Then NRZ = NRZ ^ m_GammaPrecalc

                        If m_ABufferAA Then
                            'ATENZIONE: -------------------------------------
                            'questa funzione scambia i colori del bmp ed imposta il valore 255 all'Alfa
                            NRZ.ToABuffer(m_ABuffer, m_sWeightABuffer, (HLightIndex * 3) + lIndex)
                        Else
                            NRZ.ToBMPBuffer(m_Buffer, (HLightIndex * 3) + lIndex)
                        End If

                    End If        ' set pixel destination color
                End If     ' end controlla se il vettore è interesecabile piazzando il pixel

                ' il gradiente è visto come dislocazione triangolare

                For lY = 0 To 7
                    ' Advances all eight values by one pixel. Attribute 0, screen X, moves too but
                    ' is not read inside the loop.
                    ArrayScanLine(HIScreen, lY, 0) = ArrayScanLine(HIScreen, lY, 0) + ArrayScanLine(HIScreen, lY, 2)
                Next

            Next HLightIndex

        Next HIScreen

    End Sub

    ''' <summary>
    ''' Generic edge walker with iNumElements values per vertex in SLVariables, attribute 1 being
    ''' screen Y. It stores per-row steps in column 3, then walks from IndexA's row down to IndexB's
    ''' row, clamped to the clip area. At each row it copies all values into the row's left or right
    ''' slot when attribute 0, screen X, lies beyond the current end.
    ''' </summary>
    Private Sub ScanLine_Array(ByVal SLVariables(,) As Single, _
                                     ByVal iNumElements As Integer, _
                                     ByVal ScanLine(,,) As Single, _
                                     ByVal iVerticalElements As Integer, _
                                     ByVal IndexA As Integer, _
                                     ByVal IndexB As Integer, _
                                     ByRef PolyYStart As Integer)
        Dim lIndex, lY, lMinX, lY1, larX1 As Integer
        Dim lAYIndex, lCYIndex As Integer
        Dim fMediumAbsOneUnit As Single
        Dim hf As Single
        Dim arCur(iNumElements - 1) As Single

        ' ottiene le coordinate normalizzate
        ' delle vertici
        For lY = 0 To iNumElements - 1
            ' Edge differences B - A for every attribute.
            SLVariables(lY, 3) = SLVariables(lY, IndexB) - SLVariables(lY, IndexA)
        Next

        fMediumAbsOneUnit = SLVariables(1, 3)
        ' The differences are negated when B lies above A, so the Y step is positive.
        If fMediumAbsOneUnit < 0.0F Then
            For lY = 0 To iNumElements - 1
                SLVariables(lY, 3) = -SLVariables(lY, 3)
            Next
            fMediumAbsOneUnit = -fMediumAbsOneUnit
        End If

        ' Dividing by the row count gives per-row steps; a horizontal edge keeps the whole
        ' differences. An edge from Y 2 to Y 6 with Z going from 0 to -8 steps Z by -2.
        If fMediumAbsOneUnit > 0.0F Then
            fMediumAbsOneUnit = 1.0F / fMediumAbsOneUnit
            For lY = 0 To iNumElements - 1
                SLVariables(lY, 3) = SLVariables(lY, 3) * fMediumAbsOneUnit
            Next
        End If

        If SLVariables(1, IndexA) > PolyYStart Then
            'uniform color

            For lY = 0 To iNumElements - 1
                arCur(lY) = SLVariables(lY, IndexA) + SLVariables(lY, 3)
            Next
        End If

        ' Top clip: the start values advance by the rows hidden above. Otherwise the walk starts
        ' at A's values and row.
        If SLVariables(1, IndexA) < m_ClipArea.Top Then
            lMinX = (m_ClipArea.Top)
            hf = Abs(SLVariables(1, IndexA) - lMinX)

            For lY = 0 To iNumElements - 1
                arCur(lY) = SLVariables(lY, IndexA) + SLVariables(lY, 3) * hf
            Next
        Else
            For lY = 0 To iNumElements - 1
                arCur(lY) = SLVariables(lY, IndexA)
            Next

            lMinX = SLVariables(1, IndexA)
        End If

        If SLVariables(1, IndexB) > m_ClipArea.Down Then
            lCYIndex = (m_ClipArea.Down)
        Else
            lCYIndex = SLVariables(1, IndexB)
        End If

        For lY = lMinX To lCYIndex
            If arCur(0) < ScanLine(lY, 0, 0) Then
                'viene impostalo il minimo colore della scansione triangoare

                For lY1 = 0 To iNumElements - 1
                    ScanLine(lY, lY1, 0) = arCur(lY1)
                Next
            End If

            If arCur(0) > ScanLine(lY, 0, 1) Then
                'viene impostalo il maximo colore della scansione triangoare

                For lY1 = 0 To iNumElements - 1
                    ScanLine(lY, lY1, 1) = arCur(lY1)
                Next
            End If
            For lY1 = 0 To iNumElements - 1
                arCur(lY1) += SLVariables(lY1, 3)
            Next
        Next lY
    End Sub

    ' visibility test for a face line
    ' only scanline /phong-shader supports this test
    Friend Sub get_PolygonsToRender(ByRef objInstance As N3DInstance.BaseInstance, _
                                    ByRef objCamera As N3DInstance.BaseCamera, _
                                    ByRef iCount As Integer, _
                                    ByRef dMin As Single, _
                                    ByRef dMax As Single, _
                                    ByRef arDistance() As Single, _
                                    ByRef arSortID() As modNow3D.tpSortPolygons)

        ' Collects the faces visible to the camera, with their mean camera Z, for depth sorting.
        ' Entries are written from iCount + 1 onward, and iCount ends at the last written index.
        ' Both arrays grow to twice that index when full, and dMin and dMax widen to cover every
        ' distance. Starting iCount at -1 puts the first entry at 0.
        Dim dDistance As Single
        Dim lI As Integer

        Try
            If m_N3DPoligons.Length <= 0 Then Exit Sub

            ' SET CAMERA SETTINGS
            ' imposta i parametri ottici della camera sulla scena
            m_CameraRender = objCamera
            m_objInstance = objInstance
            m_objMaterial = objInstance.Material
            m_TransformMatrix = objInstance.TransformMatrix
            m_NormalTransformMatrix = objInstance.NormalTransformMatrix
            m_P3Transformed = -1

            'dim. ottiche della camera
            'le dimensioni della camera
            m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
            m_Camera_TypeCamera = m_CameraRender.CameraType
            'Draw the poly

            For lI = 0 To m_N3DPoligons.Length - 1
                ' Uses the same behind-camera and back-face tests as the renderers. The projection
                ' only enlarges m_Bound2D; its screen points are not stored.
                If PolyVisibleScanLine(lI) Then
                    'media di distanza z tra I tre vertici del poligono nelle coord schermo
                    Polygon3VectorsPerspective(lI)

                    iCount += 1
                    ' Mean of the three Z values: -9, -12 and -15 give -12.
                    dDistance = (m_arP3VectorsTransformation(0).Z + _
                                 m_arP3VectorsTransformation(1).Z + _
                                 m_arP3VectorsTransformation(2).Z) * 0.3333333F
                    If iCount > arDistance.Length - 1 Then
                        ReDim Preserve arDistance(iCount * 2)
                    End If
                    If iCount > arSortID.Length - 1 Then
                        ReDim Preserve arSortID(iCount * 2)
                    End If

                    arDistance(iCount) = dDistance
                    arSortID(iCount).iPolygon = lI
                    arSortID(iCount).iInstance = objInstance
                    If dDistance < dMin Then dMin = dDistance
                    If dDistance > dMax Then dMax = dDistance

                End If
            Next

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try

    End Sub

    '#############################################################################
    '#############################################################################
    '###################### Trasparency ##########################################
    '#############################################################################
    '#############################################################################

    Public Sub PhongTransparent(ByVal PolyIndexes() As Integer, _
                                ByRef objInstance As N3DInstance.BaseInstance, _
                                ByRef objCamera As N3DInstance.BaseCamera, _
                                ByRef objViewPort As ViewPort)

        ' Draws the listed faces as transparent through RenderPoly_Phong, using the transparent
        ' depth buffer and the lights of the scene two parents above the instance. Faces are drawn
        ' in the order given.
        Dim I As Integer
        Dim arLights() As N3DInstance.Light = Nothing
        Dim InstanceColor As Color
        Dim Lights As N3DInstance.BaseInstances
        Dim index As Integer

        Try
            If m_N3DPoligons.Length <= 0 Then Exit Sub

            ' SET CAMERA SETTINGS
            ' imposta i parametri ottici della camera sulla scena
            m_CameraRender = objCamera
            m_objInstance = objInstance
            m_objMaterial = objInstance.Material
            'dimensioni ottiche dell'oggetto
            'dalla camera all'object trasform
            m_TransformMatrix = objInstance.TransformMatrix
            m_NormalTransformMatrix = objInstance.NormalTransformMatrix
            'misure delviewport requitas to setup the camera parameters
            m_ClipArea = objViewPort.ClipArea
            m_ClipArea.Right -= 1
            m_ClipArea.Down -= 1
            m_XBuffer = objViewPort.XBuffer
            m_ScreenSize = objViewPort.ScreenSize
            m_Buffer = objViewPort.Buffer
            m_ZBuffer = objViewPort.ZBuffer
            m_ZBufferTransparent = objViewPort.ZBufferTransparent
            m_bColorBuffer = objViewPort.GetBuffer
            m_sOffSet2D = objViewPort.OffSet2D
            m_ABufferAA = objViewPort.ABufferAA
            m_ABuffer = objViewPort.ABuffer
            m_sWeightABuffer = objViewPort.WeightABuffer

            'dim. ottiche della camera
            'le dimensioni della camera
            m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
            m_Camera_TypeCamera = m_CameraRender.CameraType
            m_ExposurePrecalc = 2.0F ^ m_CameraRender.Exposure
            m_GammaPrecalc = 1.0F / Clamp(m_CameraRender.Gamma, 1.0F, 100.0F)

            If objViewPort.SimpleMaterial = True Then
                ' setta il materiale da calcolare a nothing
                'in modo che non viene elaborato
                m_objMaterial = Nothing
            End If

            ' if material is nothing sets default
            If Me.m_objMaterial Is Nothing Then
                m_objMaterial = g_DefaultMaterial
            End If

            ' setta le variabili utilizzate in fase renderizzazione
            ' in fase non di editing
            ' resetta una sola volta per tutti i poligoni e per la stessa
            ' scena
            m_RenderSession.SetScanLineAttributes(m_CameraRender, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

            m_sTransparentWeightABuffer = 1.5259022E-05F / m_sWeightABuffer

            'Poligon
            ' ottiene la Bound 2D Massima dove
            ' gli oggetti dieengono visibili
            m_Bound2D = BoundingBox.Default

            InstanceColor = objInstance.Color.ToColor(True)

            ReDim ScanPhong(m_ClipArea.Down)

            'Draw the poly
            m_P3Transformed = -1     'used
            Lights = objInstance.Parent.Parent.Lights
            arLights = N3DInstance.Light.ToArray(Lights)

            For index = 0 To PolyIndexes.Length - 1
                ' An index outside 0..m_N3DPoligons.Length ends the whole call, so later indexes
                ' are not drawn.
                If PolyIndexes(index) < 0 Or PolyIndexes(index) > m_N3DPoligons.Length Then Exit Sub
                'Per il render trasportate o renderizzare solo la traslucidita viene settato e passato
                Call PhongTransparent(PolyIndexes(index), arLights)
            Next
            ' libera le risorse siano esse utilizzate o usate a fine compiti
            arLights = Nothing

            Erase arLights
            Lights = Nothing
            m_CameraRender = Nothing
        Catch ex As Exception
            m_CameraRender = Nothing
            If Not arLights Is Nothing Then arLights = Nothing
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Sub PhongTransparent(ByVal PolyIndex As Integer, _
                                ByRef objInstance As N3DInstance.BaseInstance, _
                                ByRef objCamera As N3DInstance.BaseCamera, _
                                ByRef objViewPort As ViewPort)
        Try
            ' Wraps the single face in a one-element list.
            Dim arPoly(0) As Integer
            arPoly(0) = PolyIndex
            PhongTransparent(arPoly, objInstance, objCamera, objViewPort)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Private Sub PhongTransparent(ByVal PolyIndex As Integer, _
                                 ByRef arLights() As N3DInstance.Light)
        ' Always transforms the face, smooth normals included, then projects and draws it. No
        ' behind-camera or back-face test is made, so faces turned away from the camera are drawn
        ' too.
        Try
            Call PolygonTransformationScanLine(PolyIndex)
            Call Polygon3VectorsPerspective(PolyIndex)

            Call RenderPoly_Phong(True, m_arP3VectorsPerspective, m_arP3VectorsTransformation, m_arNormalSmoothTransformation, arLights)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    '#############################################################################
    '#############################################################################
    '###################### functions by ray-tracing engine ######################
    '#############################################################################
    '#############################################################################

    Private Function PolyVisibleScanLine(ByVal P3 As Integer) As Boolean
        ' Transforms face P3 with smooth normals unless it is cached, and passes it when it is
        ' neither behind the camera nor culled as a back face.
        If (m_P3Transformed <> P3) Then
            Call PolygonTransformationScanLine(P3)
        End If

        Dim bAnswer As Boolean = False

        'controlla la visibilità dell'oggetto lontano
        ' coordinate PERSPTECTIVE
        '---------------------------------------
        If (Not Check_Behind() AndAlso Not Check_Hidden()) Then
            bAnswer = True
        End If
        'altrimenti l'oggetto non è visibile
        Return bAnswer
    End Function

    Friend Function PolyVisibleRT(ByVal Camera_HideBehindShapes As Boolean, _
                                  ByVal Camera_TypeCamera As N3DInstance.Camera.N3DCameraType, _
                                  ByRef arP3VectorsTransformation() As Point3D, _
                                  ByRef arP3NormalTransformation As Point3D) As Boolean
        Dim bAnswer As Boolean

        ' Lets ray-tracing code run the same behind-camera and back-face tests on data it has
        ' already transformed. The camera flags passed in overwrite this mesh's fields, and the
        ' member vertex array becomes the caller's array, so later transforms in this class write
        ' into it.
        m_Camera_HideBehindShapes = Camera_HideBehindShapes
        m_Camera_TypeCamera = Camera_TypeCamera
        m_arP3VectorsTransformation = arP3VectorsTransformation
        m_arP3NormalTransformation = arP3NormalTransformation

        bAnswer = False

        'controlla la visibilità dell'oggetto lontano
        ' coordinate PERSPTECTIVE
        '---------------------------------------
        If (Not Check_Behind() AndAlso Not Check_Hidden()) Then
            bAnswer = True
        End If
        'altrimenti l'oggetto non è visibile
        Return bAnswer
    End Function

    'POLIGONO TRIANGOLARE
    Private Function PolygonTransformationScanLine(ByVal P3 As Integer) As Array
        ' Full transform of triangle P3 for the per-pixel renderers: the three corner smooth
        ' normals from the three blocks, the face normal, and the three vertices. P3 is then
        ' marked cached.
        m_NormalTransformMatrix.VertexMultiply_3Vertices(m_N3DNormalsSmoothNative(P3), _
                                                         m_N3DNormalsSmoothNative(m_PoligonCount + 1 + P3), _
                                                         m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + P3), _
                                                         m_arNormalSmoothTransformation)
        m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))

        m_TransformMatrix.VertexMultiply_3Vertices(m_N3DVerticesNative(m_N3DPoligons(P3).IVA), _
                                                   m_N3DVerticesNative(m_N3DPoligons(P3).IVB), _
                                                   m_N3DVerticesNative(m_N3DPoligons(P3).IVC), _
                                                   m_arP3VectorsTransformation)

        m_P3Transformed = P3
        Return m_arP3VectorsTransformation
    End Function

    'used internally
    'setta il blocco pixel photo dopo aver calcolato lo ZBUFFER
    Private Sub SetPixelToBuffer(ByVal ZMed As Single, _
                                 ByVal ZIndex As Integer, _
                                 ByVal X As Integer, _
                                 ByVal YOffset As Integer, _
                                 ByVal R As Byte, _
                                 ByVal G As Byte, _
                                 ByVal B As Byte)
        ' Writes one pixel when ZMed is above the stored depth. With TestZBuffer off the
        ' comparison is still made but the depth is not stored, so later pixels are compared with
        ' the unchanged value. The byte path writes blue, green and red from X * 3 plus the row
        ' offset; the ABuffer path turns the bytes into 0..1 values and hands them to ToABuffer
        ' with the current weight.
        Dim lI As Integer

        'SCELTA DELL'OPERAZIONE SI DEVE FARE NON DIPENDENDE DAL TIPO DI SHADER (Gouraud, Phong, Lamp, ...)
        If ZMed > m_ZBuffer(ZIndex) Then
            If m_TestZBuffer Then
                m_ZBuffer(ZIndex) = ZMed
            End If
            lI = (X * 3) + YOffset

            If m_ABufferAA Then
                Call New N3DColor.ColorF(R * 0.003921568F, G * 0.003921568F, B * 0.003921568F).ToABuffer(m_ABuffer, m_sWeightABuffer, lI)
            Else
                m_Buffer(lI + 2) = R
                m_Buffer(lI + 1) = G
                m_Buffer(lI) = B
            End If

        End If       'end controlla se il vettore è interesecabile piazzando il pixel
    End Sub

    'RAY-TRACING
    Public Overrides Function Get_IntersectRay(ByVal objInstance As N3DInstance.BaseInstance, _
                                       ByVal v_RTRay As Ray, _
                                       ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
        ' Finds the nearest hit of a ray with the mesh. The ray is moved into object space;
        ' candidates come from the octree, or from every face once the object box is hit.
        ' Candidates are culled by normal direction, face box and the sign of the plane distance.
        ' The plane point is then tested inside the triangle with barycentric coordinates in the
        ' plane that drops the normal's dominant axis.
        Dim objIntersectionPoint As New IntersectionPoint

        ' Usate su ogni poligono le quali servono per trovare il punto di intersezione
        Dim A, B, C, K, ID, Alpha, Beta, V, D As Single
        Dim NX, NY, NZ As Single ' direzione del raggio
        Dim LocalMinimalDistance As Single = 100000000000000.0F 'distanza minima
        Dim PX, PY, PZ As Single
        Dim IntersectB, IntersectC, Vertex As Integer
        Dim IntersectD As Double
        Dim NewIntersectPoint As Point3D
        Dim NewIntersectDist As Single

        Dim v_RTRayOrigin As Point3D, v_RTRayDirection As Point3D
        Dim K2 As Double
        Dim Lam As Double
        Dim arListID As List(Of Integer)
        Dim bTransparent As Boolean

        ' IntersectionCount counts every accepted hit, not only the nearest. Distance starts at
        ' 1e14, and a miss returns it unchanged.
        objIntersectionPoint.IntersectionCount = 0
        objIntersectionPoint.Distance = LocalMinimalDistance

        ' controlla se è stato effettuato il CALCULATE
        ' visibile / renderizzabile
        LocalMinimalDistance = 100000000000000.0F 'distanza minima
        ' A mesh with no faces returns the empty result.
        If m_PoligonCount < 0 Then Return objIntersectionPoint

        Dim iX, iY, iZ As Single
        ' The ray is moved into object space, and its reciprocal direction feeds the slab tests;
        ' zero components leave their reciprocals at 0.
        v_RTRayOrigin = objInstance.Get_OriginPoint(v_RTRay.O)
        v_RTRayDirection = objInstance.Get_OriginNormal(v_RTRay.D)

        ' usato per collisione
        If v_RTRayDirection.X <> 0.0F Then
            iX = 1.0F / v_RTRayDirection.X
        End If
        If v_RTRayDirection.Y <> 0.0F Then
            iY = 1.0F / v_RTRayDirection.Y
        End If
        If v_RTRayDirection.Z <> 0.0F Then
            iZ = 1.0F / v_RTRayDirection.Z
        End If

        '******************OCTREE***********************************
        If RTParameters.Octree Then
            ' The octree returns the candidate face indexes along the ray. Without it, the ray
            ' must first hit the object box, and then every face is a candidate. Precalc must have
            ' run, so that the octree, plane equations and face boxes match the current geometry.
            arListID = m_OcTree.Traversal(v_RTRayOrigin, v_RTRayDirection)
        Else
            If Not m_BoundNative.RT_CheckAlignBox(v_RTRayOrigin.X, v_RTRayOrigin.Y, v_RTRayOrigin.Z, iX, iY, iZ) Then
                Return objIntersectionPoint
            End If
            arListID = m_PolyListID
        End If
        '******************CALCULATE INTERSECTION*******************
        Dim P As Integer
        If arListID.Count > 0 Then
            ' precalcola alcune normali ubicate sugli elementi
            ' del materiale
            bTransparent = False
            ' Transparent materials keep faces seen from either side. Otherwise, faces whose
            ' normal has a dot product of zero or less with the ray direction are skipped.
            If Not objInstance.Material Is Nothing Then
                bTransparent = objInstance.Material.Trasparent
            End If
            NX = v_RTRayDirection.X
            NY = v_RTRayDirection.Y
            NZ = v_RTRayDirection.Z

            ' raggio correttamente determinato.
            For Each P In arListID
                'POLYGONS LOOP
                ' check if actual element is behind the ray
                ' if not jump to the next element
                ' a rough culling
                If Not bTransparent Then
                    If m_N3DNormalsNative(P).X * NX + _
                       m_N3DNormalsNative(P).Y * NY + _
                       m_N3DNormalsNative(P).Z * NZ <= 0 Then
                        Continue For
                    End If
                End If

                ' check if actual element is into the curring
                ' octree root node. si no jump at the next element
                ' fine culling
                If Not RTParameters.Octree AndAlso _
                   Not m_BoundingPoligons(P).RT_CheckAlignBox(v_RTRayOrigin.X, _
                                                              v_RTRayOrigin.Y, _
                                                              v_RTRayOrigin.Z, _
                                                              iX, iY, iZ) Then
                    Continue For
                End If
                'HANDLING COLLISION
                '############ pre-equazione ###########
                'calcolo delle equazioni del piano  A*x + B*y + C*z + D = 0
                A = m_PlaneEquations(P).A
                B = m_PlaneEquations(P).B
                C = m_PlaneEquations(P).C
                ' operatore intermedio di semplificazione calcolo
                ID = A * NX + B * NY + C * NZ
                ' A ray parallel to the plane cannot hit it.
                If ID = 0 Then Continue For
                ' D / ID is the ray parameter t of the plane hit; differing signs mean t < 0, a
                ' hit behind the origin. For the plane z = 0 (A = B = 0, C = 1, D = 0), origin
                ' (0,0,5) and direction (0,0,-1): ID = -1, D = -5, t = 5, and the point is
                ' (0,0,0).
                D = -(A * v_RTRayOrigin.X + B * v_RTRayOrigin.Y + C * v_RTRayOrigin.Z + m_PlaneEquations(P).D)

                ' Comparisons bind tighter than Xor, so this reads (D < 0) Xor (ID < 0). A zero D
                ' is not negative, so it is kept when ID is positive.
                If D < 0 Xor ID < 0.0F Then Continue For
                '############ end pre-equazione ###########

                ' calcola il punto con una K minima- sempre positiva
                ' prossimo all'oggetto in esame ed osservato
                D /= ID

                ' create X-plane intersection point
                PX = v_RTRayOrigin.X + D * NX

                ' The plane point must lie in the face's widened box, checked axis by axis before
                ' the costlier triangle test.
                If PX > m_BoundingPoligons(P).XMax Then Continue For
                If PX < m_BoundingPoligons(P).XMin Then Continue For

                PY = v_RTRayOrigin.Y + D * NY
                If PY > m_BoundingPoligons(P).YMax Then Continue For
                If PY < m_BoundingPoligons(P).YMin Then Continue For

                PZ = v_RTRayOrigin.Z + D * NZ
                If PZ > m_BoundingPoligons(P).ZMax Then Continue For
                If PZ < m_BoundingPoligons(P).ZMin Then Continue For

                ' Projects the triangle and the point onto two axes, dropping the axis chosen in
                ' PrecalcArray. A to V are reused here as the 2D corners.
                Select Case m_PlaneEquations(P).ParticularCase
                    Case 0
                        Vertex = m_N3DPoligons(P).IVA
                        A = m_N3DVerticesNative(Vertex).X
                        B = m_N3DVerticesNative(Vertex).Y
                        Vertex = m_N3DPoligons(P).IVB
                        C = m_N3DVerticesNative(Vertex).X
                        D = m_N3DVerticesNative(Vertex).Y
                        Vertex = m_N3DPoligons(P).IVC
                        K = m_N3DVerticesNative(Vertex).X
                        V = m_N3DVerticesNative(Vertex).Y
                        Alpha = PX
                        Beta = PY

                    Case 1       'Is zero the X-axis (X constant)
                        Vertex = m_N3DPoligons(P).IVA
                        A = m_N3DVerticesNative(Vertex).Z
                        B = m_N3DVerticesNative(Vertex).Y
                        Vertex = m_N3DPoligons(P).IVB
                        C = m_N3DVerticesNative(Vertex).Z
                        D = m_N3DVerticesNative(Vertex).Y
                        Vertex = m_N3DPoligons(P).IVC
                        K = m_N3DVerticesNative(Vertex).Z
                        V = m_N3DVerticesNative(Vertex).Y
                        Alpha = PZ
                        Beta = PY

                    Case 2       'Is zero the Y-axis (Y constant)
                        Vertex = m_N3DPoligons(P).IVA
                        A = m_N3DVerticesNative(Vertex).X
                        B = m_N3DVerticesNative(Vertex).Z
                        Vertex = m_N3DPoligons(P).IVB
                        C = m_N3DVerticesNative(Vertex).X
                        D = m_N3DVerticesNative(Vertex).Z
                        Vertex = m_N3DPoligons(P).IVC
                        K = m_N3DVerticesNative(Vertex).X
                        V = m_N3DVerticesNative(Vertex).Z
                        Alpha = PX
                        Beta = PZ

                End Select


                ' On success, K2 is the weight of corner B and Lam the weight of corner C.
                If Get_Barycentric(A, B, C, D, K, V, Alpha, Beta, K2, Lam) Then
                    objIntersectionPoint.IntersectionCount += 1

                    NewIntersectPoint = New Point3D(PX, PY, PZ)
                    ' The distance is the length of the hit point after the instance transform,
                    ' measured from the origin of that space.
                    NewIntersectPoint = objInstance.TransformMatrix.VertexMultiply(NewIntersectPoint)
                    NewIntersectDist = NewIntersectPoint.Length()
                    If NewIntersectDist < objIntersectionPoint.Distance Then
                        objIntersectionPoint.Distance = NewIntersectDist
                        objIntersectionPoint.P = NewIntersectPoint

                        ' intersection normal
                        IntersectB = m_PoligonCount + 1 + P
                        IntersectC = 2 * (m_PoligonCount + 1) + P
                        ' IntersectB and IntersectC are the smooth-normal slots of corners B and
                        ' C, and corner A takes weight 1 - K2 - Lam. At K2 = Lam = 0.25, the
                        ' result is half A's normal plus a quarter each of B's and C's.
                        IntersectD = 1.0R - (K2 + Lam)

                        objIntersectionPoint.N.X = IntersectD * m_N3DNormalsSmoothNative(P).X + _
                                                   K2 * m_N3DNormalsSmoothNative(IntersectB).X + _
                                                   Lam * m_N3DNormalsSmoothNative(IntersectC).X

                        objIntersectionPoint.N.Y = IntersectD * m_N3DNormalsSmoothNative(P).Y + _
                                                   K2 * m_N3DNormalsSmoothNative(IntersectB).Y + _
                                                   Lam * m_N3DNormalsSmoothNative(IntersectC).Y

                        objIntersectionPoint.N.Z = IntersectD * m_N3DNormalsSmoothNative(P).Z + _
                                                   K2 * m_N3DNormalsSmoothNative(IntersectB).Z + _
                                                   Lam * m_N3DNormalsSmoothNative(IntersectC).Z

                        ' The blended normal is moved out with the normal matrix; it is not
                        ' normalized here.
                        objIntersectionPoint.N = objInstance.NormalTransformMatrix.VertexMultiply(objIntersectionPoint.N)
                    End If
                End If
            Next '/* POLIGON */

        End If
        Return objIntersectionPoint
        '******************END CALCULATE INTERSECTION*******************
    End Function

    'Get Barycentric coord
    Private Function Get_Barycentric(ByVal X1 As Single, _
                                     ByVal Y1 As Single, _
                                     ByVal X2 As Single, _
                                     ByVal Y2 As Single, _
                                     ByVal X3 As Single, _
                                     ByVal Y3 As Single, _
                                     ByVal PointX As Single, _
                                     ByVal PointY As Single, _
                                     ByRef Alpha As Double, _
                                     ByRef Beta As Double) As Boolean
        ' Solves P = V1 + Alpha*(V2 - V1) + Beta*(V3 - V1) in 2D. The point is accepted when
        ' neither Alpha nor Beta is below a tiny negative tolerance and Alpha + Beta <= 1. For
        ' corners (0,0), (1,0), (0,1) and point (0.25,0.25): determinant 1, Beta 0.25, Alpha 0.25,
        ' sum 0.5, inside. Alpha and Beta are written even when the result is False.
        Dim DeltaX2X1, DeltaX3X1, DeltaY2Y1, DeltaY3Y2, Det, DeltaPXX1, DeltaPYY1 As Double

        DeltaX2X1 = X2 - X1
        DeltaX3X1 = X3 - X1

        ' X1 = X2 would divide by zero below, so Beta is found from X alone and Alpha from Y. A
        ' triangle whose three X values are all equal is rejected.
        If (DeltaX2X1 = 0.0R) Then
            'If the poly-plainable orizontal line
            '(cos X1 = X2 Then direction Y1-Y2)
            'the following relationship beta = (1 - X1) / DeltaX3X1;

            'extremal cases con point C
            If DeltaX3X1 = 0.0R Then
                Return False
            Else
                DeltaPXX1 = PointX - X1
                Beta = DeltaPXX1 / DeltaX3X1
            End If

            If Beta < -1.0E-14F Then Return False        'Great approximation
            If Beta > 1.0R Then Return False

            'find alpha P passA linee parallele
            DeltaY2Y1 = Y2 - Y1
            If DeltaY2Y1 = 0.0R Then Return False
            DeltaPYY1 = PointY - Y1

            DeltaY3Y2 = Y3 - Y1

            Alpha = (DeltaPYY1 - Beta * DeltaY3Y2) / DeltaY2Y1
        Else
            'Cases tradizionali
            DeltaY2Y1 = Y2 - Y1
            DeltaY3Y2 = Y3 - Y1

            'Calculates determinant
            Beta = DeltaY3Y2 * DeltaX2X1 - DeltaX3X1 * DeltaY2Y1
            ' Beta first holds the determinant; zero means the projected corners are collinear.
            If Beta = 0.0R Then Return False

            'Calculate Beta
            DeltaPXX1 = PointX - X1
            DeltaPYY1 = PointY - Y1
            '  The line    Beta = (DeltaPY*DeltaX2X1 - DeltaPX*DeltaY2Y1) / Det
            Beta = (DeltaPYY1 * DeltaX2X1 - DeltaPXX1 * DeltaY2Y1) / Beta
            If Beta < -1.0E-14F Then Return False
            If Beta > 1.0R Then Return False
            '  The Calculates Alpha, as well as Beta
            Alpha = (DeltaPXX1 - Beta * DeltaX3X1) / DeltaX2X1
        End If

        ' The -1.0E-14 tolerance lets points lying on an edge pass despite rounding.
        If Alpha < -1.0E-14F Then
            Return False
        End If
        If Alpha + Beta > 1.0R Then
            Return False
        End If
        Return True
    End Function
End Class

End Namespace
