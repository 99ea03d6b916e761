' Path stores a growable list of 3D vertices and a list of paths, each an ordered run of vertex
' indexes with a color, and draws them as wireframe polylines by transforming every vertex with
' the instance matrix and projecting it through the camera. Gouraud, Phong and hit testing are
' handed to two optional helper shapes, which are shared by reference count. Ray intersection and
' precalc are left to the subclass. Callers add vertices and paths first; FinishCompute then
' finishes the helpers and trims both arrays to their used length. The counters start at -1 and
' always hold the index of the last used slot, not a count.
Option Strict On
Option Explicit On

Imports N3Dv1.N3DShape.N3DPrecalc
Imports N3Dv1.N3DInstance.N3DPropTools

Namespace N3DShape
Public MustInherit Class Path
    Inherits BaseShape

#Region " Membri "
    ''' <summary>
    ''' One path: the vertex indexes in drawing order plus its color.
    ''' </summary>
    Protected Structure PathSection
        Public Indexes As Integer()
        Public Color As Integer
        Public Overloads Sub set_Values(ByVal v_Indexes As Integer(), ByVal v_Color As Integer)
            ' The array is cloned, so the caller can change or reuse its own array after Add_Path
            ' without altering the stored path.
            Indexes = CType(v_Indexes.Clone(), Integer())
            Color = v_Color
        End Sub
    End Structure

    ''' <summary>
    ''' Capacity can exceed the vertices in use until FinishCompute trims it; only slots 0 to
    ''' m_PathVertexCount are real vertices.
    ''' </summary>
    Protected m_N3DVertices As Point3D()              'array che contiene i vertici della Shape (tanto per capirsi gli X, Y, Z)
    ''' <summary>
    ''' -1 when there is no vertex, 0 with one vertex, and so on.
    ''' </summary>
    Private m_PathVertexCount As Integer              'numero dei vertici che compongono la linea (e quindi la Shape)
    'Sezioni della Shape
    Protected m_N3DPath As PathSection()              'array per il Path della Shape 
    ''' <summary>
    ''' -1 when there is no path; WireFrame loops from 0 to this value inclusive.
    ''' </summary>
    Private m_PathCount As Integer                    'numero delle linee Path
    Private m_PathIndex As Integer                    'indice della Path
    'variabili per la gestione della visualizzazione
    Private m_ShapeScanLine As BaseShape
    Private m_ShapeHitTest As BaseShape
    ''' <summary>
    ''' Index of the vertex whose transformed position is cached in m_VectorTransformation; -1 means
    ''' nothing is cached.
    ''' </summary>
    Private m_VTransformed As Integer
    Private m_VectorTransformation As Point3D
    Private m_VectorPerspective As Point2D
    Private m_TransformMatrix As Matrix4
    Private m_NormalTransformMatrix As Matrix4
    Private m_WireFramePen As System.Drawing.Pen
    Private m_Camera_HideBehindShapes As Boolean
    ''' <summary>
    ''' Limit handed to NumberInRange for each projected coordinate before it becomes a drawing
    ''' point.
    ''' </summary>
    Private Const cstMaxClippingRange As Integer = 100000000
#End Region

#Region " Costruttore e Distruttore "
    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "Path"

            ' Disposing the helpers here releases this shape's reference on them when Clear
            ' re-initializes the shape.
            If Not (m_ShapeScanLine Is Nothing) Then m_ShapeScanLine.Dispose()
            If Not (m_ShapeHitTest Is Nothing) Then m_ShapeHitTest.Dispose()

            m_ShapeScanLine = Nothing
            m_ShapeHitTest = Nothing

            ' ReDim to -1 gives empty arrays, so Length - 1 equals -1 and matches the counters set
            ' below.
            ReDim m_N3DVertices(-1)
            ReDim m_N3DPath(-1)

            m_PathCount = -1
            m_PathIndex = -1
            m_PathVertexCount = -1
        Catch e As System.Exception
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            'chiama il metodo della classe base
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try
    End Sub

    'dispose
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        ' Shapes are reference counted. Each AddInstance adds one, and only the Dispose that
        ' brings the count down from 1 actually releases the helpers and arrays.
        If (m_InstanceCount > 1) Then
            m_InstanceCount -= 1
        Else
            If Not m_Disposed Then
                If disposing Then
                    If Not (m_ShapeScanLine Is Nothing) Then m_ShapeScanLine.Dispose()
                    If Not (m_ShapeHitTest Is Nothing) Then m_ShapeHitTest.Dispose()

                    If m_N3DVertices IsNot Nothing Then
                        m_N3DVertices = Nothing
                    End If
                    If m_N3DPath IsNot Nothing Then
                        m_N3DPath = Nothing
                    End If
                End If

                'finalmente fuori da tutto
                m_CameraRender = Nothing
                m_ShapeScanLine = Nothing
                m_ShapeHitTest = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End If
    End Sub

#End Region

#Region " Proprieta "
    Public Property ShapeScanLine() As BaseShape
        Get
            Return m_ShapeScanLine
        End Get
        Set(ByVal Val As BaseShape)
            ' A new helper gains a reference through AddInstance, and a replaced one is disposed.
            ' Assigning the same object again leaves its count unchanged.
            If m_ShapeScanLine Is Nothing Then
                If Not (Val Is Nothing) Then Val.AddInstance()
            Else
                If Not m_ShapeScanLine.Equals(Val) Then
                    m_ShapeScanLine.Dispose()
                    m_ShapeScanLine = Nothing
                    If Not (Val Is Nothing) Then Val.AddInstance()
                End If
            End If
            m_ShapeScanLine = Val
        End Set
    End Property

    Public Property ShapeHitTest() As BaseShape
        Get
            Return m_ShapeHitTest
        End Get
        Set(ByVal Val As BaseShape)
            ' The same reference-count rule applies as for ShapeScanLine.
            If m_ShapeHitTest Is Nothing Then
                If Not (Val Is Nothing) Then Val.AddInstance()
            Else
                If Not m_ShapeHitTest.Equals(Val) Then
                    m_ShapeHitTest.Dispose()
                    m_ShapeHitTest = Nothing
                    If Not (Val Is Nothing) Then Val.AddInstance()
                End If
            End If
            m_ShapeHitTest = Val
        End Set
    End Property
#End Region

#Region " Metodi "
    Protected MustOverride Function Get_ShapeIntersectRay(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint

    Protected MustOverride Function Get_ShapePrecalcInstance(ByVal v_Instance As N3Dv1.N3DInstance.BaseInstance) As N3Dv1.N3DShape.N3DPrecalc.BasePrecalc

    Public Sub Add_Path(ByVal lColor As Integer, ByVal v_Indexes As Integer())
        Try
            m_bFinishComputed = False
            'incremento il contatore
            m_PathCount = m_PathCount + 1
            'controllo le dimensioni dell'array e in caso lo ridimensiono
            If m_PathCount > m_N3DPath.Length - 1 Then
                ' Capacity grows to roughly twice the count. First path: count 0 against Length 0
                ' gives ReDim(0), one slot. Second: 1 > 0 gives ReDim(2), three slots. Fourth: 3 >
                ' 2 gives ReDim(6), seven slots.
                ReDim Preserve m_N3DPath(m_PathCount * 2)
            End If
            m_PathIndex = m_PathCount
            m_N3DPath(m_PathIndex).set_Values(v_Indexes, lColor)
        Catch ex As System.Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try
    End Sub

    Public Sub Add_PathVertex(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Try
            m_bFinishComputed = False
            m_PathVertexCount = m_PathVertexCount + 1
            ' Grows the vertex array with the same doubling as Add_Path.
            If m_PathVertexCount > m_N3DVertices.Length - 1 Then
                ReDim Preserve m_N3DVertices(m_PathVertexCount * 2)
            End If
            m_N3DVertices(m_PathVertexCount).Set_Values(X, Y, Z)
            ' The native bounding box grows with each vertex; Translate later shifts it instead of
            ' rebuilding it.
            m_BoundNative.AddPoint(X, Y, Z)
        Catch e As System.Exception
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub

    Public Sub MovePath(ByVal Index As Integer, ByVal traslate As Point3D)

    End Sub

    Public Sub ScalePath(ByVal Index As Integer, ByVal scale As Single)

    End Sub

    Public Overrides Sub FinishCompute()
        If m_bFinishComputed Then Exit Sub
        m_bFinishComputed = True

        ' With no vertex or only one (counter 0), the bounding box is reset to the default box.
        If m_PathVertexCount <= 0 Then
            m_BoundNative = BoundingBox.Default
        End If
        If Not (m_ShapeScanLine Is Nothing) Then m_ShapeScanLine.FinishCompute()
        If Not (m_ShapeHitTest Is Nothing) Then m_ShapeHitTest.FinishCompute()

        'dimensiona gli array
        ReDim Preserve m_N3DVertices(m_PathVertexCount)
        ReDim Preserve m_N3DPath(m_PathCount)
    End Sub

    Public Overrides Sub Gouraud(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3Dv1.N3DInstance.Light)
        If Not (m_ShapeScanLine Is Nothing) Then m_ShapeScanLine.Gouraud(objInstance, objCamera, objViewPort, colLights)
    End Sub

    Public Overrides Sub Phong(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3Dv1.N3DInstance.Light)
        If Not (m_ShapeScanLine Is Nothing) Then m_ShapeScanLine.Phong(objInstance, objCamera, objViewPort, colLights)
    End Sub

    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera) As Single
        ' Returned as the "no hit" value when there is no hit-test helper.
        HitTest = -Integer.MaxValue
        If Not (m_ShapeHitTest Is Nothing) Then HitTest = m_ShapeHitTest.HitTest(X, Y, objInstance, objCamera)
    End Function

    Public Overrides Function Get_IntersectRay(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
        Return Get_ShapeIntersectRay(objInstance, v_RTRay, RTParameters)
    End Function

    Public Overrides Function GetPrecalcInstance(ByVal v_Instance As N3Dv1.N3DInstance.BaseInstance, ByVal v_Shape As BaseShape) As N3Dv1.N3DShape.N3DPrecalc.BasePrecalc
        Return Get_ShapePrecalcInstance(v_Instance)
    End Function

    Public Overrides Sub Translate(ByVal ShiftValue As Point3D)
        Dim i As Integer
        ' Runs over every slot of the array. After FinishCompute, that is exactly the used
        ' vertices.
        For i = 0 To m_N3DVertices.Length - 1
            m_N3DVertices(i) += ShiftValue
        Next i
        m_BoundNative.Translate(ShiftValue)
        Fire_UpdateEvent()
    End Sub

    ''' <summary>
    ''' Adds each path to GP as a line through its projected vertices. A path with a vertex behind
    ''' the camera is left out, as Mesh leaves out such a polygon.
    ''' </summary>
    Public Overrides Sub WireFrame(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
        ' The camera is held only for the length of this call and is set back to Nothing at the
        ' end.
        m_CameraRender = CType(objCamera, N3Dv1.N3DInstance.Camera)
        m_TransformMatrix = objInstance.TransformMatrix
        m_NormalTransformMatrix = objInstance.NormalTransformMatrix
        m_WireFramePen = New System.Drawing.Pen(objInstance.Color.ToColor(True))
        m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
        ' m_Bound2D is rebuilt from every projected point. The cache is reset so that a vertex
        ' index cached under an earlier instance matrix is never reused.
        m_Bound2D = BoundingBox.Default
        m_VTransformed = -1

        ' m_PathCount is the last path index, so the upper bound is inclusive.
        For PT As Integer = 0 To m_PathCount
            Dim arIndexes As Integer() = m_N3DPath(PT).Indexes
            Dim INP(arIndexes.Length - 1) As System.Drawing.Point
            Dim bBehind As Boolean = False
            For I As Integer = 0 To arIndexes.Length - 1
                Dim P2D As Point2D = VectorPerspective(arIndexes(I))
                ' This reads the vertex that VectorPerspective has just transformed, so it must
                ' come right after that call.
                If Check_Behind() Then
                    bBehind = True
                    Exit For
                End If
                INP(I).X = NumberInRange(P2D.X, cstMaxClippingRange)
                INP(I).Y = NumberInRange(P2D.Y, cstMaxClippingRange)
            Next
            ' A path that stopped early because of a vertex behind the camera is not drawn at all,
            ' so no partial polyline is added.
            If Not bBehind Then DrawPath(INP, PT, GP)
        Next

        m_CameraRender = Nothing
    End Sub

    ''' <summary>
    ''' Nothing is drawn when GP is Nothing, although the projections in WireFrame still update
    ''' m_Bound2D.
    ''' </summary>
    Private Sub DrawPath(ByVal INP As System.Drawing.Point(), ByVal PT As Integer, ByRef GP As System.Drawing.Drawing2D.GraphicsPath)
        If Not (GP Is Nothing) Then
            GP.AddLines(INP)           'Draws a series of line segments that connect an array of points. 
            ' Every path except the last is closed back to its first point, and a new figure is
            ' started, so separate paths are not joined by a line. The last path stays open.
            If (PT < m_PathCount) Then
                GP.CloseFigure()
                GP.StartFigure()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Transforms vertex V by the instance matrix and caches both the result and the index.
    ''' </summary>
    Private Function VectorTransformation(ByVal V As Integer) As Point3D
        'esegue una trasformazione con la matrice TM
        m_VectorTransformation = m_TransformMatrix.VertexMultiply(m_N3DVertices(V))
        m_VTransformed = V
        VectorTransformation = m_VectorTransformation
    End Function

    Private Function VectorPerspective(ByVal V As Integer) As Point2D
        'se il vertice non è ancora trasformato lo trasforma
        If m_VTransformed <> V Then VectorTransformation(V)
        'ottiene le coordinate prospettiche del punto
        Dim pfPoint As PointF2D
        pfPoint = m_CameraRender.Get_Perspective(m_VectorTransformation)
        ' Screen coordinates are rounded to integers by CInt, and each one also extends m_Bound2D.
        m_VectorPerspective.X = CInt(pfPoint.X)
        m_VectorPerspective.Y = CInt(pfPoint.Y)
        m_Bound2D.AddPoint(m_VectorPerspective.X, m_VectorPerspective.Y, 0)
        Return m_VectorPerspective
    End Function

    Private Function Check_Behind() As Boolean
        'controlla se il punto è dietro la camera
        If m_Camera_HideBehindShapes AndAlso (m_VectorTransformation.Z >= 0) Then Return True
        Return False
    End Function
#End Region

End Class
End Namespace
