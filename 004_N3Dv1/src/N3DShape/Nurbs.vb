Option Strict On
Option Explicit On 

Namespace N3DShape
''' <summary>
''' Stores bicubic rational patches as 4x4 control points with a weight each; the last array index
''' is the patch. Each patch is sampled on a Detail x Detail grid into the internal Mesh, and
''' drawing, hit testing and ray intersection all go to that mesh.
''' </summary>
Public Class Nurbs
    Inherits BaseShape
    Implements IMeshAttributes

#Region " Membri "
    Private m_Mesh As Mesh                                      'oggetto Mesh interno
    Private m_iPatchCount As Integer                            'Numero delle Patch totali
    Private m_arCP(3, 3, 0) As Point3D                          'Array con i Punti di Controllo
    Private m_Weights(3, 3, 0) As Single                        'Array con i pesi associati ai punti di controllo
    Private m_BTable(,) As Single                               'Array che contiene i pesi delle funzioni di Bernstein
    Protected m_sDetail As Integer                              'dettaglio della superficie
#End Region

#Region "Costruttore e Distruttore"
    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        m_sDetail = 16
        Initialize() 'inizializzo l'ogggetto
    End Sub

    Public Sub New(ByVal iDettaglio As Integer)
        MyBase.New()
        modNow3D.Initialize()
        m_sDetail = iDettaglio
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "Nurbs"
            m_Mesh = New Mesh
            Clear()
        Catch e As System.Exception
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            ' The lower bound keeps steps - 1 above zero in GetTable, and the upper bound caps the
            ' vertex count at 128 x 128 per patch.
            m_sDetail = Clamp(m_sDetail, 4, 128)
            m_iPatchCount = 0                                   'resetto il contatore dei Patch al valore 0
            m_bFinishComputed = False
            m_BoundNative = Nothing                             'resetto il Boundin Box
            GetTable(m_sDetail)                                 'richiamo la sub che calcola la tabella dei pesi delle funzioni di Bernstein
            ' One patch slot stays allocated while the count is 0. AddShape writes index 0 before
            ' anything reads it.
            ReDim m_arCP(3, 3, 0)                               'ridimensiono l'array che contiene i Punti di Controllo
            ReDim m_Weights(3, 3, 0)                            'ridimensiono l'array che contiene i pesi associati ai punti di controllo
        Catch e As System.Exception
            Throw New N3Dv1.N3DException.Exception(e)
        End Try
    End Sub
#End Region

#Region "Proprieta"
    Public Property Detail() As Integer
        Get
            Detail = m_sDetail
        End Get
        Set(ByVal NewValue As Integer)
            m_sDetail = NewValue
            m_sDetail = Clamp(m_sDetail, 4, 128)
            GetTable(m_sDetail)                                 'ricalcolo il dettaglio della mesh
            RefreshMesh()
        End Set
    End Property

    Public ReadOnly Property Mesh() As Mesh
        Get
            FinishCompute()
            Return m_Mesh
        End Get
    End Property

    Public ReadOnly Property PoligonsCount() As Integer Implements IMeshAttributes.PoligonsCount
        Get
            FinishCompute()
            If m_Mesh Is Nothing Then Return 0
            Return m_Mesh.PoligonsCount
        End Get
    End Property

    Public ReadOnly Property VerticesCount() As Integer Implements IMeshAttributes.VerticesCount
        Get
            FinishCompute()
            If m_Mesh Is Nothing Then Return 0
            Return m_Mesh.VerticesCount
        End Get
    End Property
#End Region

#Region "Metodi"
    ''' <summary>
    ''' Weights are reset to 1 by AddShape, so set them after the patch is added. The mesh is only
    ''' rebuilt on the next FinishCompute.
    ''' </summary>
    Public Sub SetWeight(ByVal indexPatch As Integer, ByVal indexCV As Integer, ByVal sWeight As Single)
        Dim iVI As Integer
        Dim iVJ As Integer
        ' indexCV runs 0 to 15, with the column first. For example, 6 gives (2, 1), which is the
        ' weight of CV32.
        iVI = indexCV Mod 4
        ' For a non-negative indexCV this equals indexCV \ 4.
        iVJ = CInt(Fix(indexCV / 4))
        m_Weights(iVI, iVJ, indexPatch) = sWeight
        m_bFinishComputed = False
    End Sub

    ''' <summary>
    ''' CVrc is stored at m_arCP(r - 1, c - 1, k). With every weight at 1 the patch behaves as a
    ''' plain Bezier patch.
    ''' </summary>
    Public Sub AddShape(ByVal CV11 As Point3D, ByVal CV12 As Point3D, ByVal CV13 As Point3D, ByVal CV14 As Point3D, ByVal CV21 As Point3D, ByVal CV22 As Point3D, ByVal CV23 As Point3D, ByVal CV24 As Point3D, ByVal CV31 As Point3D, ByVal CV32 As Point3D, ByVal CV33 As Point3D, ByVal CV34 As Point3D, ByVal CV41 As Point3D, ByVal CV42 As Point3D, ByVal CV43 As Point3D, ByVal CV44 As Point3D)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        m_iPatchCount = m_iPatchCount + 1                       'incremento di uno il numero dei Patch
        k = m_iPatchCount - 1                                   'assegno alla variabile k il valore dell'indice (ricorda che la base è 0)
        ' ReDim Preserve can only change the last dimension, which is why the patch index comes
        ' last in both arrays.
        ReDim Preserve m_Weights(3, 3, k)
        For i = 0 To 3
            For j = 0 To 3
                m_Weights(i, j, k) = 1                          'inizializzo l'array dei Pesi
            Next j
        Next i
        ReDim Preserve m_arCP(3, 3, k)                          'ridimensiono l'array che conterra i Punti di Controllo
        m_arCP(0, 0, k) = CV11                                  'Inserisco il Vertice di Controllo 11
        m_arCP(0, 1, k) = CV12                                  'Inserisco il Vertice di Controllo 12
        m_arCP(0, 2, k) = CV13                                  'Inserisco il Vertice di Controllo 13
        m_arCP(0, 3, k) = CV14                                  'Inserisco il Vertice di Controllo 14
        m_arCP(1, 0, k) = CV21                                  'Inserisco il Vertice di Controllo 21
        m_arCP(1, 1, k) = CV22                                  'Inserisco il Vertice di Controllo 22
        m_arCP(1, 2, k) = CV23                                  'Inserisco il Vertice di Controllo 23
        m_arCP(1, 3, k) = CV24                                  'Inserisco il Vertice di Controllo 24
        m_arCP(2, 0, k) = CV31                                  'Inserisco il Vertice di Controllo 31
        m_arCP(2, 1, k) = CV32                                  'Inserisco il Vertice di Controllo 32
        m_arCP(2, 2, k) = CV33                                  'Inserisco il Vertice di Controllo 33
        m_arCP(2, 3, k) = CV34                                  'Inserisco il Vertice di Controllo 34
        m_arCP(3, 0, k) = CV41                                  'Inserisco il Vertice di Controllo 41
        m_arCP(3, 1, k) = CV42                                  'Inserisco il Vertice di Controllo 42
        m_arCP(3, 2, k) = CV43                                  'Inserisco il Vertice di Controllo 43
        m_arCP(3, 3, k) = CV44                                  'Inserisco il Vertice di Controllo 44
        ' The box encloses the control points. With positive weights the surface stays inside
        ' their convex hull.
        For i = 0 To 3
            For j = 0 To 3
                m_BoundNative.AddPoint(m_arCP(i, j, k))         'aggiungo i punti al BoundingBox
            Next j
        Next i
        m_bFinishComputed = False
    End Sub

    Public Overrides Sub FinishCompute()
        If m_bFinishComputed Then Exit Sub
        ' The flag is set before the rebuild so that Mesh or count reads made by the update event
        ' do not start a second rebuild.
        m_bFinishComputed = True
        RefreshMesh()
    End Sub

    ''' <summary>
    ''' These members use the internal mesh as it was last rebuilt.
    ''' </summary>
    Public Overrides Function Get_IntersectRay(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
        Return m_Mesh.Get_IntersectRay(objInstance, v_RTRay, RTParameters)
    End Function

    Public Overrides Function GetPrecalcInstance(ByVal v_Instance As N3Dv1.N3DInstance.BaseInstance, ByVal v_Shape As BaseShape) As N3Dv1.N3DShape.N3DPrecalc.BasePrecalc
        ' The tessellated mesh is passed as the shape, not v_Shape.
        Return m_Mesh.GetPrecalcInstance(v_Instance, m_Mesh)
    End Function

    Public Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera) As Single
        Return m_Mesh.HitTest(X, Y, objInstance, objCamera)
    End Function

    Public Overrides Sub Gouraud(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3Dv1.N3DInstance.Light)
        m_Mesh.Gouraud(objInstance, objCamera, objViewPort, colLights)
    End Sub

    Public Overrides Sub Phong(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, ByRef colLights() As N3Dv1.N3DInstance.Light)
        m_Mesh.Phong(objInstance, objCamera, objViewPort, colLights)
    End Sub

    Public Overrides Sub WireFrame(ByRef objInstance As N3Dv1.N3DInstance.BaseInstance, ByRef objCamera As N3Dv1.N3DInstance.BaseCamera, ByRef objViewPort As ViewPort, Optional ByRef GP As System.Drawing.Drawing2D.GraphicsPath = Nothing)
        m_Mesh.WireFrame(objInstance, objCamera, objViewPort, GP)
    End Sub

    ''' <summary>
    ''' Moving every control point moves a rational patch by the same amount, so the weights stay as
    ''' they are.
    ''' </summary>
    Public Overrides Sub Translate(ByVal ShiftValue As Point3D)
        Dim iP As Integer
        Dim iI As Integer
        Dim iJ As Integer
        For iP = 0 To m_iPatchCount - 1
            For iI = 0 To 3
                For iJ = 0 To 3
                    m_arCP(iI, iJ, iP) += ShiftValue
                Next iJ
            Next iI
        Next iP
        m_BoundNative.Translate(ShiftValue)
        m_bFinishComputed = False
        Fire_UpdateEvent()
    End Sub

    ''' <summary>
    ''' Builds Detail x Detail vertices per patch, linked into (Detail - 1)^2 quads. For example, 2
    ''' patches at Detail 16 give 512 vertices and 450 quads.
    ''' </summary>
    Public Sub RefreshMesh()
        Dim i As Integer
        Dim CurrV As Integer
        Dim CurrP As Integer
        Dim ArPoly As Mesh.Poly3Edge()
        Dim VColorN() As Point3D                                'variabile per il calcolo delle normali ai vertici
        Dim p3D As Point3D
        Dim s As Single
        Dim Denom As Single
        Dim BI As Single
        Dim iU As Integer
        Dim iV As Integer
        Dim Incr_V As Integer
        Dim Num_Vert As Integer
        Dim Num_Vert_Patch As Integer
        Dim iP As Integer
        Dim iI As Integer
        Dim iJ As Integer
        Dim iIJ As Integer
        Dim iK As Integer
        Dim iL As Integer
        Dim [iS] As Integer

        m_Mesh.Clear()
        Num_Vert_Patch = 0
        ' This is the last index, so 1 is subtracted from the vertex count.
        Num_Vert = (m_iPatchCount * m_sDetail * m_sDetail) - 1
        ReDim VColorN(Num_Vert)
        [iS] = -1
        For iP = 0 To m_iPatchCount - 1
            For iU = 0 To m_sDetail - 1
                For iV = 0 To m_sDetail - 1
                    p3D = New Point3D(0, 0, 0)
                    Denom = 0
                    For iI = 0 To 3
                        For iJ = 0 To 3
                            ' This is the rational basis: the Bernstein product times the weight.
                            ' With all weights 1, Denom sums to 1.
                            BI = m_BTable(iI, iU) * m_BTable(iJ, iV) * m_Weights(iI, iJ, iP)
                            p3D += m_arCP(iI, iJ, iP) * BI
                            Denom = Denom + BI
                        Next iJ
                    Next iI
                    ' If every weight of the patch is 0, Denom is 0 and the vertex becomes
                    ' infinite or NaN.
                    s = 1 / Denom
                    p3D *= s
                    m_Mesh.Add_Vertex(p3D.X, p3D.Y, p3D.Z)
                    [iS] += 1
                    ' The normal slot follows the order of Add_Vertex, so VColorN is indexed by
                    ' the global vertex number.
                    VColorN([iS]) = GetNormals(iU, iV, iP)
                Next iV
            Next iU
            ' Inside a patch, the vertex (u, v) has index u * Detail + v. CurrP works out to (iK -
            ' 1) * Detail + iL - 1. At Detail 4, iK = 1 and iL = 1 give the quad 0, 1, 5, 4.
            iIJ = -1
            For iK = 1 To m_sDetail - 1
                Incr_V = iK * m_sDetail
                For iL = 1 To m_sDetail - 1
                    iIJ += 1
                    CurrV = Incr_V + iL
                    CurrP = iIJ + (iK - 1)
                    m_Mesh.Add_Poligon4Edge(CurrP + Num_Vert_Patch, CurrP + 1 + Num_Vert_Patch, CurrV + Num_Vert_Patch, CurrV - 1 + Num_Vert_Patch)
                Next iL
            Next iK
            ' The next patch's indices are offset by the vertices already added.
            Num_Vert_Patch = m_Mesh.VerticesCount
        Next iP

        With m_Mesh
            .Get_Surface(0, -1)
            ' IVA, IVB and IVC are global vertex indices, so they index VColorN directly.
            ArPoly = .GetArrayPoly3Edge
            For i = 0 To .PoligonsCount - 1
                'aggiungo le normali ai poligoni
                .SetSmoothPoligonNormals(i, VColorN(ArPoly(i).IVA), VColorN(ArPoly(i).IVB), VColorN(ArPoly(i).IVC))
            Next i
        End With
        Fire_UpdateEvent()
    End Sub

    ''' <summary>
    ''' Fills the four cubic Bernstein values for steps evenly spaced t from 0 to 1 inclusive. For
    ''' steps 4, t = 1/3 gives 8/27, 12/27, 6/27 and 1/27. Each column sums to 1.
    ''' </summary>
    Private Sub GetTable(ByVal steps As Integer)
        Dim t As Single
        Dim tt As Single
        Dim t1 As Single
        Dim t2 As Single
        Dim dt As Single
        Dim i As Integer
        dt = CSng(1.0# / (steps - 1))                           '(1 / (steps - 1)) 'legge passo (Delta)
        t = 0                                                   'Razionalizzazione Parametro
        ReDim m_BTable(3, 0 To steps - 1)                       'Ridimensiono la tabella dei valori delle funzioni di Bernstein
        For i = 1 To steps                                      'ciclo sulla profondita
            tt = t * t                                          'elevo al quadrato il razionalizzatore (Performance)
            t1 = CSng(1.0# - t)                                 'imposto i valori delle funzioni Bernstein (Performance)
            t2 = t1 * t1                                        'Elevo al quadrato la funzione di base
            m_BTable(0, i - 1) = t1 * t2                        'Calcolo la funzione di Bernstein B0(t)
            m_BTable(1, i - 1) = 3.0! * t * t2                  'Calcolo la funzione di Bernstein B1(t)
            m_BTable(2, i - 1) = 3.0! * tt * t1                 'Calcolo la funzione di Bernstein B2(t)
            m_BTable(3, i - 1) = t * tt                         'Calcolo la funzione di Bernstein B3(t)
            ' t is accumulated as a Single, so the last value can differ slightly from 1.
            t = t + dt                                          'Incremento
        Next i                                                  'Incremento iterativo
    End Sub

    ''' <summary>
    ''' Takes tangents along both grid directions from differences of neighbouring control points,
    ''' then combines, inverts and normalises them.
    ''' </summary>
    Private Function GetNormals(ByVal iU As Integer, ByVal iV As Integer, ByVal iP As Integer) As Point3D
        Dim iI As Integer
        Dim iJ As Integer
        Dim dU As Point3D
        Dim dV As Point3D
        dU = Nothing
        For iI = 0 To 3
            For iJ = 0 To 2
                dU += m_BTable(iI, iU) * m_BTable(iJ, iV) * (m_arCP(iI, iJ + 1, iP) - m_arCP(iI, iJ, iP))
            Next iJ
        Next iI
        ' At the last column t is 1, where B0 to B2 are zero, so the loop above adds nothing. This
        ' term supplies the difference of the last two control points.
        If iV = (m_sDetail - 1) Then
            For iI = 0 To 3
                dU += m_BTable(iI, iU) * m_BTable(3, iV) * (m_arCP(iI, 3, iP) - m_arCP(iI, 2, iP))
            Next iI
        End If
        ' The factor does not change the direction once the result is normalised.
        dU *= 2
        dV = Nothing
        For iI = 0 To 2
            For iJ = 0 To 3
                dV += m_BTable(iI, iU) * m_BTable(iJ, iV) * (m_arCP(iI + 1, iJ, iP) - m_arCP(iI, iJ, iP))
            Next iJ
        Next iI
        ' This is the same end case for the last row in the other direction.
        If iU = (m_sDetail - 1) Then
            For iJ = 0 To 3
                dV = dV + m_BTable(3, iU) * m_BTable(iJ, iV) * (m_arCP(3, iJ, iP) - m_arCP(2, iJ, iP))
            Next iJ
        End If
        dV *= 2
        GetNormals = dU * dV
        GetNormals.Invert()
        GetNormals.Normalize()
    End Function
#End Region

End Class
End Namespace
