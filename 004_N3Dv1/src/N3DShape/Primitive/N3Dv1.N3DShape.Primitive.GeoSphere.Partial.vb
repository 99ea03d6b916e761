' Builds a geodesic sphere mesh. It starts from a tetrahedron, octahedron or icosahedron,
' normalizes the corners, and splits each triangle into four through its edge midpoints, Details −
' 1 times. The resulting triangle soup is then welded into shared vertices and handed to the Mesh
' base, scaled by 2000. Setting Details or GeoType always clears the mesh and rebuilds it, so the
' constructors set the type first and Details last. Welding uses a per-instance KD-tree over every
' triangle corner: each cluster of coincident corners keeps one representative, triangle indices
' are rewritten to it, and the kept vertices are then renumbered densely. The base polyhedron
' lives in class-level shared buffers, and the details and type round-trip through XML attributes.
Imports N3Dv1.N3DXML
Imports N3Dv1.N3DException
Imports System.ComponentModel.Design.Serialization

Namespace N3DShape.Primitive
#Region "GeoSphere (Public Class)"
    ''' <summary>
    ''' A Mesh whose geometry is generated rather than loaded: its vertex and polygon data are
    ''' replaced whenever Details or GeoType is set.
    ''' </summary>
    Public Class GeoSphere
        Inherits Mesh

#Region "Construction / Destruction"

        ''' <summary>
        ''' Default sphere: an icosahedron at Details 4, since CInt(Math.Sqrt(16)) = 4. That gives 3
        ''' subdivision passes, 20 × 4³ = 1280 triangles and 10 × 4³ + 2 = 642 welded vertices.
        ''' </summary>
        Public Sub New()
            Call Me.Initialize()
            ' The type must be assigned before Details, because the Details setter builds the mesh
            ' immediately with whatever m_GeoType holds.
            m_GeoType = GeoEnum.Icosa
            Details = CInt(Math.Sqrt(16))
        End Sub

        ''' <summary>
        ''' Builds at once. v_Details goes through the Details setter and is clamped, so 1 becomes 2
        ''' and 12 becomes 9.
        ''' </summary>
        Public Sub New(ByVal v_Details As Integer, ByVal v_GeoType As GeoEnum)
            Call Me.Initialize()
            m_GeoType = v_GeoType
            Details = v_Details
        End Sub

        ''' <summary>
        ''' Gives the mesh its name and its own KD-tree, which the welding step needs. Any failure
        ''' here is rethrown wrapped in the library's N3DException.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_Name = "GeoSphere"
                m_KDTree = New N3DKDTree3D
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <exclude />
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            ' Instances are counted: while more than one holder remains, only the count drops. The
            ' last holder releases the KD-tree, and only when disposing is True.
            If Me.m_InstanceCount > 1 Then
                Me.m_InstanceCount -= 1
            Else
                If Not Me.m_Disposed Then
                    If disposing Then
                        Me.m_KDTree.Dispose()
                    End If

                    ' Imposta i campi dei tipi riferimento su null per consentire all'oggetto di
                    ' essere liberato dal Garbage Collector
                    Me.m_objInstance = Nothing
                    Me.m_objMaterial = Nothing
                End If
                ' Set on every final call, so later calls skip the release block.
                Me.m_Disposed = True
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Subdivision level, kept in 2..9 by the Details setter; the build runs Details − 1
        ''' passes.
        ''' </summary>
        Private m_Details As Integer

        ''' <summary>
        ''' Selects which base polyhedron Create3DObject starts from.
        ''' </summary>
        Private m_GeoType As GeoEnum

#Region "GeoSphere Properties"

        Public Property Details() As Integer
            Get
                Return m_Details
            End Get
            Set(ByVal Value As Integer)
                ' Values outside 2..9 are clamped, so at least one subdivision pass always runs. Each
                ' level holds four times the triangles of the one before. Level 9 is the last whose
                ' edges are longer than the tolerance that merges vertices, and from 15 the count
                ' leaves the Integer range.
                m_Details = Clamp(Value, 2, 9)
                ' Every assignment rebuilds the whole mesh, even when the value is unchanged.
                Call BuildGeoSphere(m_Details, m_GeoType)
            End Set
        End Property

        Public Property GeoType() As GeoEnum
            Get
                Return m_GeoType
            End Get
            Set(ByVal Value As GeoEnum)
                m_GeoType = Value
                ' Rebuilds with the current m_Details, which both constructors have already set.
                Call BuildGeoSphere(m_Details, m_GeoType)
            End Set
        End Property

#End Region

#Region "GeoSphere Private Methods"

        ''' <summary>
        ''' Clears the mesh, builds the base polyhedron into the shared buffers, then subdivides and
        ''' welds it into this mesh. The name is saved and restored around Clear so the rebuilt mesh
        ''' keeps it.
        ''' </summary>
        Private Sub BuildGeoSphere(ByVal v_Details As Integer, ByVal v_GeoType As GeoEnum)
            Dim _nomi As String
            _nomi = Me.m_Name
            Me.Clear()
            Me.m_Name = _nomi
            m_lAngResPrimitives = 1
            Call Create3DObject(v_GeoType)
            Call Get_PoligonSubdivision(v_Details, True)
        End Sub

#Region "Create3Dobject"

        ''' <summary>
        ''' Fills the shared ArrayVertex with the faces of the chosen polyhedron (4, 8 or 20
        ''' triangles) and copies them into ArrayObject.Poly, with NPoly set to the count. Finally
        ''' every corner is normalized, so the differing scales of the three coordinate tables (the
        ''' icosahedron's reach about 10.6) are not carried into the mesh.
        ''' </summary>
        Private Sub Create3DObject(ByVal v_GeoType As GeoEnum)

            Select Case v_GeoType
                Case GeoEnum.Tetra
                    ' SetPolyNumber takes the upper bound, so 3 gives four triangles. Each is
                    ' allocated with its own three-point array before set_Values writes into it.
                    Call SetPolyNumber(ArrayVertex, 3)
                    ArrayVertex(0).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(0).PT(1).set_Values(0.333333, -0.942809, -0.00140914)
                    ArrayVertex(0).PT(2).set_Values(0.333333, 0.471405, 0.815087)

                    ArrayVertex(1).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(1).PT(1).set_Values(0.333333, 0.471405, 0.815087)
                    ArrayVertex(1).PT(2).set_Values(0.333333, 0.471404, -0.817906)

                    ArrayVertex(2).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(2).PT(1).set_Values(0.333333, 0.471404, -0.817906)
                    ArrayVertex(2).PT(2).set_Values(0.333333, -0.942809, -0.00140914)

                    ArrayVertex(3).PT(0).set_Values(0.333333, -0.942809, -0.00140914)
                    ArrayVertex(3).PT(1).set_Values(0.333333, 0.471404, -0.817906)
                    ArrayVertex(3).PT(2).set_Values(0.333333, 0.471405, 0.815087)

                    Call SetPolyNumber(ArrayObject.Poly, 3)

                    ' Structure assignment copies the triangle, but its PT field is an array
                    ' reference, so ArrayObject.Poly and ArrayVertex share the same corner points.
                    ArrayObject.Poly(0) = ArrayVertex(0)
                    ArrayObject.Poly(1) = ArrayVertex(1)
                    ArrayObject.Poly(2) = ArrayVertex(2)
                    ArrayObject.Poly(3) = ArrayVertex(3)

                    ' NPoly is the count, one more than the bound given to SetPolyNumber.
                    ArrayObject.NPoly = 4

                Case GeoEnum.Octa
                    Call SetPolyNumber(ArrayVertex, 7)

                    ArrayVertex(0).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(0).PT(1).set_Values(0.0000000672981, -1, -0.00140911)
                    ArrayVertex(0).PT(2).set_Values(0.0000000672981, 0.0000000673574, 0.998591)

                    ArrayVertex(1).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(1).PT(1).set_Values(0.0000000672981, 0.0000000673574, 0.998591)
                    ArrayVertex(1).PT(2).set_Values(-0.0000000672981, 1, -0.00140925)

                    ArrayVertex(2).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(2).PT(1).set_Values(-0.0000000672981, 1, -0.00140925)
                    ArrayVertex(2).PT(2).set_Values(-0.0000000672981, -0.0000000672387, -1.00141)

                    ArrayVertex(3).PT(0).set_Values(-1, -0.0000000672387, -0.00140911)
                    ArrayVertex(3).PT(1).set_Values(-0.0000000672981, -0.0000000672387, -1.00141)
                    ArrayVertex(3).PT(2).set_Values(0.0000000672981, -1, -0.00140911)

                    ArrayVertex(4).PT(0).set_Values(1, 0.0000000673574, -0.00140925)
                    ArrayVertex(4).PT(1).set_Values(0.0000000672981, 0.0000000673574, 0.998591)
                    ArrayVertex(4).PT(2).set_Values(0.0000000672981, -1, -0.00140911)

                    ArrayVertex(5).PT(0).set_Values(1, 0.0000000673574, -0.00140925)
                    ArrayVertex(5).PT(1).set_Values(-0.0000000672981, 1, -0.00140925)
                    ArrayVertex(5).PT(2).set_Values(0.0000000672981, 0.0000000673574, 0.998591)

                    ArrayVertex(6).PT(0).set_Values(1, 0.0000000673574, -0.00140925)
                    ArrayVertex(6).PT(1).set_Values(-0.0000000672981, -0.0000000672387, -1.00141)
                    ArrayVertex(6).PT(2).set_Values(-0.0000000672981, 1, -0.00140925)

                    ArrayVertex(7).PT(0).set_Values(1, 0.0000000673574, -0.00140925)
                    ArrayVertex(7).PT(1).set_Values(0.0000000672981, -1, -0.00140911)
                    ArrayVertex(7).PT(2).set_Values(-0.0000000672981, -0.0000000672387, -1.00141)

                    Call SetPolyNumber(ArrayObject.Poly, 7)

                    ArrayObject.Poly(0) = ArrayVertex(0)
                    ArrayObject.Poly(1) = ArrayVertex(1)
                    ArrayObject.Poly(2) = ArrayVertex(2)
                    ArrayObject.Poly(3) = ArrayVertex(3)
                    ArrayObject.Poly(4) = ArrayVertex(4)
                    ArrayObject.Poly(5) = ArrayVertex(5)
                    ArrayObject.Poly(6) = ArrayVertex(6)
                    ArrayObject.Poly(7) = ArrayVertex(7)

                    ArrayObject.NPoly = 8


                Case GeoEnum.Icosa
                    Call SetPolyNumber(ArrayVertex, 19)


                    ArrayVertex(0).PT(0).set_Values(-10.6368, 0, -0.032807)
                    ArrayVertex(0).PT(1).set_Values(-4.75693, -9.51386, -0.032807)
                    ArrayVertex(0).PT(2).set_Values(-4.75693, -2.93994, 9.01541)

                    ArrayVertex(1).PT(0).set_Values(-10.6368, 0, -0.032807)
                    ArrayVertex(1).PT(1).set_Values(-4.75693, -2.93994, 9.01541)
                    ArrayVertex(1).PT(2).set_Values(-4.75693, 7.69687, 5.5593)

                    ArrayVertex(2).PT(0).set_Values(-10.6368, 0, -0.032807)
                    ArrayVertex(2).PT(1).set_Values(-4.75693, 7.69687, 5.5593)
                    ArrayVertex(2).PT(2).set_Values(-4.75693, 7.69687, -5.62491)

                    ArrayVertex(3).PT(0).set_Values(-10.6368, 0, -0.032807)
                    ArrayVertex(3).PT(1).set_Values(-4.75693, 7.69687, -5.62491)
                    ArrayVertex(3).PT(2).set_Values(-4.75693, -2.93994, -9.08102)

                    ArrayVertex(4).PT(0).set_Values(-10.6368, 0, -0.032807)
                    ArrayVertex(4).PT(1).set_Values(-4.75693, -2.93994, -9.08102)
                    ArrayVertex(4).PT(2).set_Values(-4.75693, -9.51386, -0.032807)

                    ArrayVertex(5).PT(0).set_Values(-4.75693, -9.51386, -0.032807)
                    ArrayVertex(5).PT(1).set_Values(4.75693, -7.69688, -5.62491)
                    ArrayVertex(5).PT(2).set_Values(4.75693, -7.69687, 5.5593)

                    ArrayVertex(6).PT(0).set_Values(-4.75693, -2.93994, 9.01541)
                    ArrayVertex(6).PT(1).set_Values(4.75693, -7.69687, 5.5593)
                    ArrayVertex(6).PT(2).set_Values(4.75693, 2.93994, 9.01541)

                    ArrayVertex(7).PT(0).set_Values(-4.75693, 7.69687, 5.5593)
                    ArrayVertex(7).PT(1).set_Values(4.75693, 2.93994, 9.01541)
                    ArrayVertex(7).PT(2).set_Values(4.75693, 9.51386, -0.032808)

                    ArrayVertex(8).PT(0).set_Values(-4.75693, 7.69687, -5.62491)
                    ArrayVertex(8).PT(1).set_Values(4.75693, 9.51386, -0.032808)
                    ArrayVertex(8).PT(2).set_Values(4.75693, 2.93994, -9.08102)

                    ArrayVertex(9).PT(0).set_Values(-4.75693, -2.93994, -9.08102)
                    ArrayVertex(9).PT(1).set_Values(4.75693, 2.93994, -9.08102)
                    ArrayVertex(9).PT(2).set_Values(4.75693, -7.69688, -5.62491)

                    ArrayVertex(10).PT(0).set_Values(4.75693, -7.69687, 5.5593)
                    ArrayVertex(10).PT(1).set_Values(-4.75693, -2.93994, 9.01541)
                    ArrayVertex(10).PT(2).set_Values(-4.75693, -9.51386, -0.032807)

                    ArrayVertex(11).PT(0).set_Values(4.75693, 2.93994, 9.01541)
                    ArrayVertex(11).PT(1).set_Values(-4.75693, 7.69687, 5.5593)
                    ArrayVertex(11).PT(2).set_Values(-4.75693, -2.93994, 9.01541)

                    ArrayVertex(12).PT(0).set_Values(4.75693, 9.51386, -0.032808)
                    ArrayVertex(12).PT(1).set_Values(-4.75693, 7.69687, -5.62491)
                    ArrayVertex(12).PT(2).set_Values(-4.75693, 7.69687, 5.5593)

                    ArrayVertex(13).PT(0).set_Values(4.75693, 2.93994, -9.08102)
                    ArrayVertex(13).PT(1).set_Values(-4.75693, -2.93994, -9.08102)
                    ArrayVertex(13).PT(2).set_Values(-4.75693, 7.69687, -5.62491)

                    ArrayVertex(14).PT(0).set_Values(4.75693, -7.69688, -5.62491)
                    ArrayVertex(14).PT(1).set_Values(-4.75693, -9.51386, -0.032807)
                    ArrayVertex(14).PT(2).set_Values(-4.75693, -2.93994, -9.08102)

                    ArrayVertex(15).PT(0).set_Values(10.6368, 0, -0.032807)
                    ArrayVertex(15).PT(1).set_Values(4.75693, 2.93994, 9.01541)
                    ArrayVertex(15).PT(2).set_Values(4.75693, -7.69687, 5.5593)

                    ArrayVertex(16).PT(0).set_Values(10.6368, 0, -0.032807)
                    ArrayVertex(16).PT(1).set_Values(4.75693, 9.51386, -0.032808)
                    ArrayVertex(16).PT(2).set_Values(4.75693, 2.93994, 9.01541)

                    ArrayVertex(17).PT(0).set_Values(10.6368, 0, -0.032807)
                    ArrayVertex(17).PT(1).set_Values(4.75693, 2.93994, -9.08102)
                    ArrayVertex(17).PT(2).set_Values(4.75693, 9.51386, -0.032808)

                    ArrayVertex(18).PT(0).set_Values(10.6368, 0, -0.032807)
                    ArrayVertex(18).PT(1).set_Values(4.75693, -7.69688, -5.62491)
                    ArrayVertex(18).PT(2).set_Values(4.75693, 2.93994, -9.08102)

                    ArrayVertex(19).PT(0).set_Values(10.6368, 0, -0.032807)
                    ArrayVertex(19).PT(1).set_Values(4.75693, -7.69687, 5.5593)
                    ArrayVertex(19).PT(2).set_Values(4.75693, -7.69688, -5.62491)

                    Call SetPolyNumber(ArrayObject.Poly, 19)

                    ArrayObject.Poly(0) = ArrayVertex(0)
                    ArrayObject.Poly(1) = ArrayVertex(1)
                    ArrayObject.Poly(2) = ArrayVertex(2)
                    ArrayObject.Poly(3) = ArrayVertex(3)
                    ArrayObject.Poly(4) = ArrayVertex(4)
                    ArrayObject.Poly(5) = ArrayVertex(5)
                    ArrayObject.Poly(6) = ArrayVertex(6)
                    ArrayObject.Poly(7) = ArrayVertex(7)
                    ArrayObject.Poly(8) = ArrayVertex(8)
                    ArrayObject.Poly(9) = ArrayVertex(9)
                    ArrayObject.Poly(10) = ArrayVertex(10)
                    ArrayObject.Poly(11) = ArrayVertex(11)
                    ArrayObject.Poly(12) = ArrayVertex(12)
                    ArrayObject.Poly(13) = ArrayVertex(13)
                    ArrayObject.Poly(14) = ArrayVertex(14)
                    ArrayObject.Poly(15) = ArrayVertex(15)
                    ArrayObject.Poly(16) = ArrayVertex(16)
                    ArrayObject.Poly(17) = ArrayVertex(17)
                    ArrayObject.Poly(18) = ArrayVertex(18)
                    ArrayObject.Poly(19) = ArrayVertex(19)

                    ArrayObject.NPoly = 20

            End Select

            Dim i As Integer
            Dim j As Integer
            ' Normalizing through ArrayObject.Poly also changes the points seen through
            ' ArrayVertex, because the PT arrays are shared.
            For i = 0 To ArrayObject.NPoly - 1
                For j = 0 To 2
                    ArrayObject.Poly(i).PT(j).Normalize()
                Next j
            Next i


        End Sub

#End Region


#Region "Poligon Subdivision"

        ''' <summary>
        ''' Subdivides the base triangles, then welds their corners into an indexed mesh and passes
        ''' vertices and triangles to the Mesh base. Example: an icosahedron at v_Details 2 gets one
        ''' pass, giving 80 triangles and 240 corners, which weld to 42 vertices. A tetrahedron at
        ''' the same level gives 16 triangles and 10 vertices, an octahedron 32 and 18.
        ''' </summary>
        Private Sub Get_PoligonSubdivision(ByVal v_Details As Integer, ByVal bNormalize As Boolean)

            Dim NewObjct As pr_object
            Dim WorkObjct As pr_object
            Dim TPoly As pr_triangle = pr_triangle.GetDefault()

            Dim SB1 As Point3D
            Dim SB2 As Point3D
            Dim SB3 As Point3D

            ReDim WorkObjct.Poly(-1)
            ReDim NewObjct.Poly(-1)

            Dim I As Integer
            Dim J As Integer
            Dim G As Integer

            Dim c As Integer
            ' Processo di suddivisione poligoni
            ' ---------------------------------
            ' MiniBuffer : ArrayVertex(ind)
            ' Buffer Comune : NewObjct
            ' Buffer Finale Suddiviso : WorkObjct

            WorkObjct = ArrayObject

            ' WorkObjct begins as a copy of the shared ArrayObject and still points at its Poly
            ' array. Each pass replaces it with a four-times-larger triangle array, e.g. 20 → 80 →
            ' 320 triangles for an icosahedron at level 3.
            For G = 1 To v_Details - 1
                NewObjct.NPoly = WorkObjct.NPoly * 4
                Call SetPolyNumber(NewObjct.Poly, (NewObjct.NPoly - 1))
                For I = 0 To WorkObjct.NPoly - 1
                    TPoly = WorkObjct.Poly(I)
                    ' Edge midpoints: SB1 lies on edge 0–2, SB2 on 0–1 and SB3 on 1–2. With
                    ' bNormalize they are normalized like the base corners, which keeps the new
                    ' points on the sphere instead of on the flat faces.
                    SB1 = Point3D.MidPoint(TPoly.PT(0), TPoly.PT(2))
                    SB2 = Point3D.MidPoint(TPoly.PT(0), TPoly.PT(1))
                    SB3 = Point3D.MidPoint(TPoly.PT(1), TPoly.PT(2))

                    If bNormalize Then
                        SB1.Normalize()
                        SB2.Normalize()
                        SB3.Normalize()
                    End If

                    ' Triangle I's four children occupy slots 4I..4I+3: three corner triangles and
                    ' the middle one. Each keeps the parent's cyclic order (SB1, SB2, SB3 is a
                    ' rotation of SB2, SB3, SB1), so the winding is preserved.
                    J = I * 4
                    NewObjct.Poly(J).Set_Values(TPoly.PT(0), SB2, SB1)
                    NewObjct.Poly(J + 1).Set_Values(SB2, TPoly.PT(1), SB3)
                    NewObjct.Poly(J + 2).Set_Values(SB1, SB2, SB3)
                    NewObjct.Poly(J + 3).Set_Values(SB1, SB3, TPoly.PT(2))
                Next I

                ' On the first pass WorkObjct.Poly is still the ArrayObject array; on later passes
                ' it is the previous level's own copy.
                If G > 1 Then
                    WorkObjct.Poly = Nothing
                End If

                WorkObjct.NPoly = NewObjct.NPoly
                ' Clone is shallow: the triangles' PT arrays stay shared with NewObjct.Poly. This
                ' works only because SetPolyNumber gives NewObjct a fresh array with fresh PT
                ' arrays at the start of the next pass.
                WorkObjct.Poly = CType(NewObjct.Poly.Clone(), pr_triangle())
            Next G

            ' Sono state realizzate delle strutture necessarie per collegare le coordinate 
            ' dei vettori con la mesh.

            Dim VertexList As PolyByVertex()
            Dim TmpList(-1) As Point3D
            Dim PtNum As Integer

            PtNum = -1
            Dim PolyCoord As Integer

            PolyCoord = -1
            Dim TPolyS(-1) As pr_Poly

            Dim TmpSi(-1) As Single
            Dim TmpPoer(-1) As Integer

            Dim NewList() As Point3D
            Dim NewNum As Integer


            ' Prima Fase : Si estraggono i vertici della mesh.
            For I = 0 To WorkObjct.NPoly - 1
                For J = 0 To 2
                    ' Si salvano le coordinate dei vettori in un vettore.
                    PtNum += 1
                    ' Grows by doubling: at PtNum 0 the empty array gets one slot, at 1 three, at
                    ' 3 seven. The spare slots are trimmed once all corners are stored.
                    If PtNum > TmpList.Length - 1 Then
                        ReDim Preserve TmpList(PtNum * 2)
                    End If
                    TmpList(PtNum) = WorkObjct.Poly(I).PT(J)
                    ' Questo vettore sarà utilizzato come una delle basi della mesh.
                Next J
                PolyCoord += 1
                If PolyCoord > TPolyS.Length - 1 Then
                    ReDim Preserve TPolyS(PolyCoord * 2)
                End If

                G = I * 3
                TPolyS(PolyCoord).Set_Values(G, G + 1, G + 2)

                ' Si salvano i vertici dei poligoni.
            Next I

            ReDim Preserve TmpList(PtNum)
            ReDim Preserve TPolyS(PolyCoord)

            ' Si salvano quei punti la cui posizione spaziale sia identica tra loro,
            '   e se ne mantiene uno solo.

            ' Vengono aggiunti i vertici dei poligoni
            ReDim VertexList(PtNum)
            ' PolyNum is the last used slot of each corner's triangle list, so −1 means empty.
            For I = 0 To PtNum
                VertexList(I).PolyNum = -1
            Next I

            ' Vengono aggiunti gli indici dei poligoni per ogni vertice
            Dim K1 As Integer
            Dim K2 As Integer
            Dim K3 As Integer
            ' Before welding, each corner belongs to exactly one triangle. The same logic runs for
            ' corners A, B and C: a list gets three slots at first use and doubles when full.
            For I = 0 To PolyCoord
                K1 = TPolyS(I).A
                VertexList(K1).PolyNum += 1
                If VertexList(TPolyS(I).A).PolyNum = 0 Then
                    ReDim VertexList(TPolyS(I).A).Poly(2)
                ElseIf VertexList(TPolyS(I).A).PolyNum >= VertexList(TPolyS(I).A).Poly.Length Then
                    ReDim Preserve VertexList(TPolyS(I).A).Poly(VertexList(TPolyS(I).A).Poly.Length * 2)
                End If
                VertexList(TPolyS(I).A).Poly(VertexList(TPolyS(I).A).PolyNum) = I

                K2 = TPolyS(I).B
                VertexList(K2).PolyNum += 1
                If VertexList(TPolyS(I).B).PolyNum = 0 Then
                    ReDim VertexList(TPolyS(I).B).Poly(2)
                ElseIf VertexList(TPolyS(I).B).PolyNum >= VertexList(TPolyS(I).B).Poly.Length Then
                    ReDim Preserve VertexList(TPolyS(I).B).Poly(VertexList(TPolyS(I).B).Poly.Length * 2)
                End If
                VertexList(TPolyS(I).B).Poly(VertexList(TPolyS(I).B).PolyNum) = I

                K3 = TPolyS(I).C
                VertexList(K3).PolyNum += 1
                If VertexList(TPolyS(I).C).PolyNum = 0 Then
                    ReDim VertexList(TPolyS(I).C).Poly(2)
                ElseIf VertexList(TPolyS(I).C).PolyNum >= VertexList(TPolyS(I).C).Poly.Length Then
                    ReDim Preserve VertexList(TPolyS(I).C).Poly(VertexList(TPolyS(I).C).Poly.Length * 2)
                End If

                VertexList(TPolyS(I).C).Poly(VertexList(TPolyS(I).C).PolyNum) = I
            Next I


            ' Viene importato il buffer dove verranno estratti i vertici distinti.
            ReDim m_KDVertex(PtNum)
            ' The KD-tree is built over every unwelded corner, with index pointing back into
            ' TmpList and VertexList.
            For I = 0 To PtNum
                m_KDVertex(I).index = I
                m_KDVertex(I).position = TmpList(I)
            Next I
            m_KDTree.Balance(m_KDVertex)
            ' K marks the corners kept as cluster representatives; T marks those already absorbed
            ' into a cluster.
            Dim K() As Boolean = New Boolean(PtNum + 1) {}
            Dim T() As Boolean = New Boolean(PtNum + 1) {}
            Dim Candidate As New N3DKDTree3D.NearestElement
            ' Result buffers are sized for the worst case, where every corner falls within the
            ' search radius.
            ReDim Candidate.dist2(PtNum + 1)
            ReDim Candidate.index(PtNum + 1)
            For I = 0 To PtNum
                If Not T(I) Then
                    ' Ricerca all'interno della mesh
                    Candidate.found = 0
                    Candidate.max = PtNum + 1
                    Candidate.got_heap = 0
                    ' dist2(0) seeds the search radius, and max lets every corner be returned.
                    ' Results are read from index 1 up to found.
                    Candidate.dist2(0) = 0.00001
                    Candidate.SearchPosition = TmpList(I)
                    m_KDTree.locatePhotons(m_KDVertex, Candidate, 1)
                    K(I) = True
                    For j = 1 To Candidate.found

                        ' Si segna il vertice come già individuato.
                        T(Candidate.index(j).Index) = True

                        ' Si sostituiscono al vertice precedentemente salvato,
                        '   quello nuovo all'intero di VertexList. 

                        If I <> Candidate.index(j).Index Then
                            ' Each triangle of the duplicate moves to I's list, and its corner is
                            ' renamed from the duplicate's index to I. At level 2 of an
                            ' icosahedron, a base vertex collapses 5 corners and an edge midpoint
                            ' 6.
                            For G = 0 To VertexList(Candidate.index(j).index).PolyNum
                                VertexList(I).PolyNum += 1
                                If VertexList(I).PolyNum >= VertexList(I).Poly.Length Then
                                    ReDim Preserve VertexList(I).Poly(VertexList(I).Poly.Length * 2)
                                End If
                                VertexList(I).Poly(VertexList(I).PolyNum) = VertexList(Candidate.index(j).Index).Poly(G)
                                TPolyS(VertexList(Candidate.index(j).Index).Poly(G)).UnionVertex(I, Candidate.index(j).index)
                            Next G

                            ' Il doppio vertice viene eliminato.
                            VertexList(Candidate.index(j).index).PolyNum = -1
                            ' The duplicate's list is emptied so it contributes nothing later; K
                            ' stays False for it.
                            ReDim VertexList(Candidate.index(j).Index).Poly(-1)
                        End If
                    Next j
                End If
            Next I


            ' Compacts the kept corners into indices 0..NewNum in their original order. NewNum
            ' never exceeds I, so each target slot has already been processed. Every index written
            ' into a triangle here is smaller than any later searchIndex, so UnionVertex never
            ' renames a corner twice.
            NewNum = -1
            ReDim NewList(0)
            For I = 0 To PtNum
                If K(I) Then
                    NewNum += 1
                    If NewNum > NewList.Length - 1 Then
                        ReDim Preserve NewList(NewNum * 2)
                    End If
                    NewList(NewNum) = TmpList(I)
                    For G = 0 To VertexList(I).PolyNum
                        VertexList(NewNum).PolyNum += 1
                        If VertexList(NewNum).PolyNum >= VertexList(NewNum).Poly.Length Then
                            ReDim Preserve VertexList(NewNum).Poly(VertexList(NewNum).Poly.Length * 2)
                        End If
                        VertexList(NewNum).Poly(VertexList(NewNum).PolyNum) = VertexList(I).Poly(G)
                        TPolyS(VertexList(I).Poly(G)).UnionVertex(NewNum, I)
                    Next G
                    VertexList(I).PolyNum = -1
                    ReDim VertexList(I).Poly(-1)
                End If
            Next I
            ' NewList now holds exactly the distinct vertices, e.g. 642 for the default
            ' icosahedron at Details 4.
            ReDim Preserve NewList(NewNum)
            J = 0
            For I = 0 To NewList.Length - 1
                If J + 2 > TmpSi.Length - 1 Then
                    ReDim Preserve TmpSi((J + 2) * 2)
                End If
                c = I
                ' Coordinates are multiplied by 2000 and stored as Single, as x, y, z in turn.
                TmpSi(J) = NewList(c).X * 2000
                TmpSi(J + 1) = NewList(c).Y * 2000
                TmpSi(J + 2) = NewList(c).Z * 2000
                J += 3
            Next I
            ' Trimmed to exactly three values per vertex before Add_Vertices.
            ReDim Preserve TmpSi(J - 1)
            Me.Add_Vertices(TmpSi)
            J = 0
            For I = 0 To TPolyS.Length - 1
                ' Each triangle is written as four integers: the corner count 3, then its three
                ' compacted vertex indices. So 80 triangles give 320 entries.
                If J + 3 > TmpPoer.Length - 1 Then
                    ReDim Preserve TmpPoer((J + 3) * 2)
                End If
                TmpPoer(J) = 3
                c = I
                TmpPoer(J + 1) = TPolyS(c).A
                TmpPoer(J + 2) = TPolyS(c).B
                TmpPoer(J + 3) = TPolyS(c).C
                J += 4
            Next I
            ReDim Preserve TmpPoer(J - 1)
            ' The polygon indices refer to the vertex order just given to Add_Vertices;
            ' Get_Surface then runs on the completed data.
            Me.Add_Poligons(TmpPoer, 0)
            Call Me.Get_Surface(0, -1)
            TmpSi = Nothing
            TmpPoer = Nothing


        End Sub

        ' Classe dove vengono salvati i Vertex assieme ai loro poligoni condivisi.
        Private Structure PolyByVertex
            Public VertexID As Integer
            ''' <summary>
            ''' Upper bound in use within Poly, or −1 when the list is empty; Poly may hold spare
            ''' slots beyond it.
            ''' </summary>
            Public PolyNum As Integer
            Public Poly() As Integer
        End Structure

#End Region

#Region "Structures"

        ''' <summary>
        ''' One triangle as three points. A new structure's PT is Nothing, and VBFixedArray does not
        ''' allocate it. Instances must therefore come from GetDefault or Initialize before any
        ''' corner is written.
        ''' </summary>
        Private Structure pr_triangle
            <VBFixedArray(2)> Public PT() As Point3D
            Public Shared Function GetDefault() As pr_triangle
                Dim A As pr_triangle
                A.Initialize()
                Return A
            End Function
            Public Sub Initialize()
                ReDim PT(2)
            End Sub

            ''' <summary>
            ''' The ByRef points are only read and assigned into PT.
            ''' </summary>
            Public Sub Set_Values(ByRef A As Point3D, ByRef B As Point3D, ByRef C As Point3D)
                PT(0) = A
                PT(1) = B
                PT(2) = C
            End Sub
        End Structure

        ''' <summary>
        ''' A triangle as three vertex indices: first into the flattened corner list, then into the
        ''' welded and compacted vertex list.
        ''' </summary>
        Private Structure pr_Poly
            Public A As Integer
            Public B As Integer
            Public C As Integer
            Public Sub Set_Values(ByVal v_A As Integer, ByVal v_B As Integer, ByVal v_C As Integer)
                A = v_A
                B = v_B
                C = v_C
            End Sub

            ''' <summary>
            ''' Replaces the first corner equal to searchIndex and leaves the triangle unchanged if
            ''' none matches. Since a triangle's corners are distinct, at most one is affected.
            ''' </summary>
            Public Sub UnionVertex(ByVal newIndex As Integer, ByVal searchIndex As Integer)
                Select Case searchIndex
                    Case A : A = newIndex
                    Case B : B = newIndex
                    Case C : C = newIndex
                End Select
            End Sub
        End Structure

        ''' <summary>
        ''' Written to XML by member name, so renaming a member stops saved files from parsing.
        ''' </summary>
        Public Enum GeoEnum As Integer
            Icosa = 0
            Octa = 1
            Tetra = 2
        End Enum

        ' Classe contentente poligoni e il numero.
        Private Structure pr_object
            ''' <summary>
            ''' Count of triangles in use; Poly is sized with upper bound NPoly − 1.
            ''' </summary>
            Public NPoly As Integer
            Public Poly() As pr_triangle
        End Structure

        Private Shared m_NumFascia As Integer
        Private Shared m_NumParal As Integer
        Private Shared m_lAngResPrimitives As Integer
        ''' <summary>
        ''' Shared by all GeoSphere instances: every build overwrites this buffer and ArrayObject,
        ''' and ArrayObject.Poly shares its corner points with it.
        ''' </summary>
        Private Shared ArrayVertex() As pr_triangle
        Private Shared ArrayObject As pr_object

        ''' <summary>
        ''' Per instance: created in Initialize, rebalanced from m_KDVertex on each build, and
        ''' disposed by the last Dispose.
        ''' </summary>
        Private m_KDTree As N3DKDTree3D
        Private m_KDVertex() As N3DKDTree3D.Element
        Private Const cstStartDimension As Integer = 2000
        Private Const cstResPrimitives As Integer = 100

#End Region

#Region "Structure Utilities"
        ''' <summary>
        ''' Bound is the upper index, so a Bound of 19 gives 20 triangles, each with its own
        ''' three-point array from GetDefault.
        ''' </summary>
        Private Shared Sub SetPolyNumber(ByRef arPoly() As pr_triangle, ByVal Bound As Integer)
            Dim I As Integer
            ReDim arPoly(Bound)
            For I = 0 To Bound
                arPoly(I) = pr_triangle.GetDefault
            Next I
        End Sub

#End Region

        ''' <summary>
        ''' Adds the Schema Type for GeoSphere.
        ''' </summary>
        ''' <param name="Schemas">Schema Type List.</param>
        ''' <remarks></remarks>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))
            ' Registers this type's schema together with the schemas of the element, node,
            ' connection and base-shape types it builds on.
            Dim Schema As New N3DSchemaType("N3Dv1.N3DShape.Primitive.GeoSphere", "Schemas/N3Dv1.N3DShape.Primitive.GeoSphere.v1.0.xsd", Nothing, 1, "")
            Schema.InnerSchemas = New List(Of N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
        End Sub

        ' N3DShape.Mesh And SubClass only.
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
            ' Base attributes come first. Then details is written with the English culture and
            ' geotype as the enum member name, the forms ReadAttributes parses.
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New N3DXMLAttribute("details", Me.m_Details.ToString(g_EngCultureInfo)))
            Attributes.Add(New N3DXMLAttribute("geotype", Me.m_GeoType.ToString))
        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
            Dim V As String
            V = Attributes.Read("geotype", False)
            ' Enum.Parse accepts the member name written by WriteAttributes and throws on an
            ' unknown one. It is read first, so that Details builds the mesh of this type.
            If V IsNot Nothing Then Me.m_GeoType = [Enum].Parse(GetType(GeoEnum), V)
            V = Attributes.Read("details", False)
            ' Goes through the property, so the value is clamped to 2..9 and the mesh is rebuilt
            ' with the type just read. Without a details attribute the current mesh stays as it
            ' is, even if geotype changed.
            If V IsNot Nothing Then Me.Details = Integer.Parse(V, g_EngCultureInfo)
            ' The base attributes are read last, after the geometry has been regenerated.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

    End Class
#End Region

End Namespace
