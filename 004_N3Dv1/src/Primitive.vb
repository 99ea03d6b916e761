' Builds ready-made 3D shapes (sphere, cube, torus, cone, cylinder, disc, geodesic sphere and
' NURBS patches) and sets each one, with a name and colour, on an N3DInstance.Object. Each public
' shape function uses the caller's object or creates one, then sets its Shape, usually from a
' matching Mesh function. The mesh functions write vertices into a flat Single array holding x, y
' and z for each vertex. They write polygons into a flat Integer array holding a corner count
' followed by that many vertex indices, pass both to the Mesh and call Get_Surface over polygon
' index ranges. The round shapes step an angle through a cycle of 36000 units, so Details sets the
' number of points per ring. The geodesic sphere starts from a hard-coded solid of 4, 8 or 20
' triangles, splits each triangle into four per level and merges coincident corners.
Option Explicit On
Imports System.Math
Imports System.Drawing

Public NotInheritable Class Primitive
    Implements IDisposable

    ''' <summary>
    ''' Set by the first Dispose call and never cleared, so later calls skip the release step.
    ''' </summary>
    Protected m_Disposed As Boolean = False
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Drops the references to the two geodesic work arrays whatever the value of disposing; no
    ''' other field is released.
    ''' </summary>
    Protected Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            ArrayVertex = Nothing
            ArrayObject = Nothing
        End If
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Working counts shared by a Mesh function and its private helpers: the Mesh function resets
    ''' them, the compute step fills them, and the polygon step reads them, so calls on one instance
    ''' must not overlap.
    ''' </summary>
    Private m_Details As Integer
    Private m_Details2 As Integer
    Private m_NumFascia As Integer
    Private m_NumParal As Integer
    Private m_NumParal2 As Integer
    ''' <summary>
    ''' Chooses which hard-coded base solid Create3DObject loads: 4, 8 or 20 triangles for the three
    ''' values.
    ''' </summary>
    Public Enum N3DGeoType
        Geo_Tetra = 0
        Geo_Octa = 1
        Geo_Icosa = 2
    End Enum

    ''' <summary>
    ''' One triangle as three points; the VBFixedArray attribute does not allocate PT, so PT stays
    ''' Nothing until Initialize runs.
    ''' </summary>
    Private Structure pr_triangle
        <VBFixedArray(2)> Public PT() As Point3D
        Public Sub Initialize()
            ReDim PT(2)
        End Sub
        ''' <summary>
        ''' Returns a triangle whose PT already holds three slots, so Set_Values and PT(j) writes on
        ''' it do not hit a Nothing array.
        ''' </summary>
        Public Shared Function GetDefault() As pr_triangle
            GetDefault = New pr_triangle
            GetDefault.Initialize()
        End Function
        ''' <summary>
        ''' Writes into the existing PT array, which must already be allocated through Initialize or
        ''' GetDefault.
        ''' </summary>
        Public Sub Set_Values(ByRef A As Point3D, ByRef B As Point3D, ByRef C As Point3D)
            With Me
                .PT(0) = A
                .PT(1) = B
                .PT(2) = C
            End With
        End Sub
    End Structure
    ''' <summary>
    ''' A triangle given as three indices into the flattened point list built in
    ''' Get_PoligonSubdivision.
    ''' </summary>
    Private Structure pr_Poly
        Public A, B, C As Integer
        Public Sub Set_Values(ByVal v_A As Integer, ByVal v_B As Integer, ByVal v_C As Integer)
            With Me
                .A = v_A
                .B = v_B
                .C = v_C
            End With
        End Sub
        ''' <summary>
        ''' Select Case stops at the first field equal to searchIndex, so only one of A, B, C is
        ''' rewritten; if none matches the triangle is left unchanged.
        ''' </summary>
        Public Sub UnionVertex(ByVal newIndex As Integer, ByVal searchIndex As Integer)
            With Me
                Select Case searchIndex
                    Case .A
                        .A = newIndex
                    Case .B
                        .B = newIndex
                    Case .C
                        .C = newIndex
                End Select
            End With
        End Sub
    End Structure
    ''' <summary>
    ''' A list of triangles; NPoly holds the count, so the valid entries are Poly(0) to Poly(NPoly -
    ''' 1).
    ''' </summary>
    Private Structure pr_object
        Public NPoly As Integer 'from 0 to N
        Public Poly() As pr_triangle
    End Structure
    ''' <summary>
    ''' Base solid for the geodesic sphere, filled by Create3DObject and read by
    ''' Get_PoligonSubdivision; both are kept as fields across those two calls.
    ''' </summary>
    Private ArrayVertex() As pr_triangle
    Private ArrayObject As pr_object

    Private m_GeoType As N3DGeoType

    ''' <summary>
    ''' Multiplies every angle before it is rounded with CInt for N3DSin and N3DCos; at 1 the angles
    ''' pass through unchanged apart from rounding.
    ''' </summary>
    Private m_lAngResPrimitives As Integer = 1
    ''' <summary>
    ''' Half the extent used by every shape: poles and rings sit at 2000 from the origin, and the
    ''' geodesic sphere's points are scaled by it.
    ''' </summary>
    Private Const cstStartDimension As Integer = 2000
    Private Const cstResPrimitives As Integer = 100

#Region " Sphere "

    ''' <summary>
    ''' Because m_PrObject3D is ByRef, a variable passed in that holds Nothing receives the new
    ''' object too. Any exception, including one from building the mesh, comes out wrapped in
    ''' N3DException.Exception.
    ''' </summary>
    Public Function Sphere(ByVal Details As Integer, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = SphereMesh(Details)
            m_PrObject3D.Name = "Sphere"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(0, 255, 0))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Runs SphereCompute before SpherePointToPoly, because the polygon step uses the ring count
    ''' m_NumFascia and the VerticesCount that the compute step leaves behind.
    ''' </summary>
    Public Function SphereMesh(ByVal Details As Integer) As N3DShape.Mesh
        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_NumFascia = 0
        m_NumParal = 0
        SphereCompute(v_objMesh)
        SpherePointToPoly(v_objMesh)
        Return v_objMesh
    End Function 'SphereMesh
    ''' <summary>
    ''' Vertex 0 is the pole at Y = +2000, then come rings of points, then the pole at Y = -2000.
    ''' With Details = 8 the step is 4500 and the rings lie at section angles 31500, 36000 and 4500,
    ''' giving 1 + 3 × 8 + 1 = 26 vertices.
    ''' </summary>
    Private Sub SphereCompute(ByRef v_objMesh As N3DShape.Mesh)
        Dim N As Single
        'SPHERE
        Dim lAng As Single
        Dim lAng2 As Single
        Dim lAng2Tmp As Integer
        Dim iAng As Integer
        Dim sScale As Single
        Dim sSection As Single
        Dim lTmp As Single
        Dim Variables() As Single

        'CALCULATE COUNT OF PRIMITIVES
        iAng = 35999 'maximum PolarAngle 
        ' Angular step between neighbouring points on a ring and between rings; for example
        ' Details = 4 gives 9000, so each ring holds points at 0, 9000, 18000 and 27000.
        lTmp = CSng(36000 / m_Details)
        ' Starts one step past 27000 so that the first ring is not placed on the pole already
        ' written as vertex 0.
        lAng = 27000 + lTmp        'second parallel (because first parallel is only a point)
        N = 36000       'one cycle PolarAngle
        lAng2Tmp = 0
        'Z = first vertex
        ReDim Preserve Variables(lAng2Tmp + 2) 'allocate memory
        Variables(lAng2Tmp + 0) = 0 'X
        Variables(lAng2Tmp + 1) = cstStartDimension 'Y
        Variables(lAng2Tmp + 2) = 0 'Z
        lAng2Tmp += 2 + 1
        'Z others vertex
        For sSection = lAng To N Step lTmp
            m_NumFascia += 1
            For lAng2 = 0 To iAng Step lTmp
                ' Ring radius comes from the section angle; every point of one ring shares it and
                ' the same Y.
                sScale = cstStartDimension * N3DCos(CInt(CSng(sSection * m_lAngResPrimitives)))
                ' Doubles the capacity whenever the next triple would not fit, so the number of
                ' reallocations grows only with the log of the vertex count.
                If (lAng2Tmp + 2) > (Variables.Length - 1) Then ReDim Preserve Variables((lAng2Tmp + 2) * 2)
                Variables(lAng2Tmp + 0) = -sScale * N3DSin(CInt(CSng(lAng2 * m_lAngResPrimitives)))     'X
                Variables(lAng2Tmp + 1) = -cstStartDimension * N3DSin(CInt(CSng(sSection * m_lAngResPrimitives))) 'Y
                Variables(lAng2Tmp + 2) = sScale * N3DCos(CInt(CSng(lAng2 * m_lAngResPrimitives)))      'Z
                lAng2Tmp += 2 + 1
            Next 'lAng2
        Next 'sSection
        'CALCULATE COUNT OF PRIMITIVES (else direction)
        lAng = sSection - N        'continue one step after the last ring of the first loop
        ' Stops at least one step short of 9000, leaving that step for the lower pole; with
        ' Details = 4 this bound is 0 and the second loop adds no ring.
        N = 9000 - lTmp 'maximum section of polar angle
        For sSection = lAng To N Step lTmp
            m_NumFascia += 1
            For lAng2 = 0 To iAng Step lTmp
                sScale = cstStartDimension * N3DCos(CInt(CSng(sSection * m_lAngResPrimitives)))
                If (lAng2Tmp + 2) > (Variables.Length - 1) Then ReDim Preserve Variables((lAng2Tmp + 2) * 2)
                Variables(lAng2Tmp + 0) = -sScale * N3DSin(CInt(CSng(lAng2 * m_lAngResPrimitives)))     'X
                Variables(lAng2Tmp + 1) = -cstStartDimension * N3DSin(CInt(CSng(sSection * m_lAngResPrimitives))) 'Y
                Variables(lAng2Tmp + 2) = sScale * N3DCos(CInt(CSng(lAng2 * m_lAngResPrimitives)))      'Z
                lAng2Tmp += 2 + 1
            Next 'lAng2
        Next 'sSection
        'Z = last vertex
        ReDim Preserve Variables(lAng2Tmp + 2)
        Variables(lAng2Tmp + 0) = 0 'X
        Variables(lAng2Tmp + 1) = -cstStartDimension 'Y
        Variables(lAng2Tmp + 2) = 0 'Z
        lAng2Tmp += 2 + 1
        v_objMesh.Add_Vertices(Variables)
        Erase Variables
    End Sub
    ''' <summary>
    ''' Treats ring j (from 1) as vertices m_Details × (j - 1) + 1 to m_Details × j, between pole 0
    ''' and the last vertex. With Details = 4 and one ring this builds 4 triangles on the upper pole
    ''' and 4 on the lower pole.
    ''' </summary>
    Private Sub SpherePointToPoly(ByRef v_objMesh As N3DShape.Mesh)
        Dim i As Integer
        Dim j As Integer
        Dim iPolyLast As Integer
        Dim iV As Integer
        Dim Variables() As Integer

        iPolyLast = 0
        ' An upper bound of -1 gives an empty array of length 0, so the first growth check always
        ' reallocates.
        ReDim Variables(-1)

        'FIRST FASCIA
        For i = 1 To m_Details - 1
            If (iPolyLast + 3) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 3) * 2)
            Variables(iPolyLast + 0) = 3
            Variables(iPolyLast + 1) = 0                      'first vertex
            Variables(iPolyLast + 2) = i + 1                  'next vertex
            Variables(iPolyLast + 3) = i                      'previous vertex
            iPolyLast += 3 + 1 'up pointer
        Next
        'LAST VERY POLY OF FIRST FASCIA
        ReDim Preserve Variables(iPolyLast + 3)
        Variables(iPolyLast + 0) = 3
        Variables(iPolyLast + 1) = 0           'first vertex
        Variables(iPolyLast + 2) = 1       'next vertex
        Variables(iPolyLast + 3) = i       'previous vertex '(in first fascia iP=iP_)
        iPolyLast += 3 + 1
        'OTHER POLY
        'OTHER FACIA
        For j = 1 To m_NumFascia - 1
            For i = 1 To m_Details - 1
                If (iPolyLast + 4) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 4) * 2)
                Variables(iPolyLast + 0) = 4
                Variables(iPolyLast + 1) = m_Details * j + i             'first parallel, this point
                Variables(iPolyLast + 2) = m_Details * (j - 1) + i       'first parallel, previous point
                Variables(iPolyLast + 3) = m_Details * (j - 1) + i + 1   'second parallel, previous point
                Variables(iPolyLast + 4) = m_Details * j + i + 1
                iPolyLast += 2 + 2 + 1
            Next 'i
            'LAST VERY POLY FOR EACH FACIA
            If (iPolyLast + 4) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 4) * 2)
            Variables(iPolyLast + 0) = 4
            Variables(iPolyLast + 1) = m_Details * j + i
            Variables(iPolyLast + 2) = m_Details * (j - 1) + i
            Variables(iPolyLast + 3) = m_Details * (j - 1) + 1
            Variables(iPolyLast + 4) = m_Details * j + 1
            iPolyLast += 2 + 2 + 1
        Next 'j
        'OTHER END
        j = m_NumFascia
        ' The lower pole is the last vertex added, so its index is the count minus one; this holds
        ' because the mesh was new and empty before SphereCompute.
        iV = CInt(v_objMesh.VerticesCount - 1)
        ' Fan from the last ring to the lower pole; with Details = 8 and three rings the last ring
        ' is 17 to 24 and the pole is 25.
        For i = 1 To m_Details - 1
            If (iPolyLast + 3) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 3) * 2)
            Variables(iPolyLast + 0) = 3
            Variables(iPolyLast + 1) = m_Details * (j - 1) + i         'first parallel, this point
            Variables(iPolyLast + 2) = m_Details * (j - 1) + i + 1     'second parallel, previous point
            Variables(iPolyLast + 3) = iV
            iPolyLast += 3 + 1
        Next 'i
        'LAST VERY POLY
        ReDim Preserve Variables(iPolyLast + 3)
        Variables(iPolyLast + 0) = 3
        Variables(iPolyLast + 1) = m_Details * (j - 1) + i         'first parallel, this point
        Variables(iPolyLast + 2) = m_Details * (j - 1) + 1     'second parallel, previous point
        Variables(iPolyLast + 3) = iV
        iPolyLast += 3 + 1

        With v_objMesh
            .Add_Poligons(Variables)
            ' A single call covering every polygon, using the same 0 to -1 range as the other
            ' one-group shapes.
            .Get_Surface(0, -1)
        End With
        Erase Variables

    End Sub


#End Region

#Region " Cube "

    ''' <summary>
    ''' Same pattern as Sphere: the ByRef object is created when absent, and failures come out as
    ''' N3DException.Exception.
    ''' </summary>
    Public Function Cube(Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = CubeMesh()
            m_PrObject3D.Name = "Cube"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(255, 128, 192))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Vertices 0 to 3 form the face at Z = +2000 and vertices 4 to 7 the face at Z = -2000, in
    ''' matching x, y order, so index n + 4 lies behind index n.
    ''' </summary>
    Public Function CubeMesh() As N3DShape.Mesh
        Dim v_objMesh As New N3DShape.Mesh
        With v_objMesh
            .Add_Vertex(-2000, -2000, 2000)
            .Add_Vertex(2000, -2000, 2000)
            .Add_Vertex(2000, 2000, 2000)
            .Add_Vertex(-2000, 2000, 2000)
            .Add_Vertex(-2000, -2000, -2000)
            .Add_Vertex(2000, -2000, -2000)
            .Add_Vertex(2000, 2000, -2000)
            .Add_Vertex(-2000, 2000, -2000)

            ' Each face lists its corners counter-clockwise as seen from outside the cube; a new
            ' face should keep that order so that all faces turn the same way.
            .Add_Poligon4Edge(0, 1, 2, 3) 'front
            .Add_Poligon4Edge(5, 4, 7, 6) 'back
            .Add_Poligon4Edge(1, 0, 4, 5) 'down
            .Add_Poligon4Edge(7, 3, 2, 6) 'up
            .Add_Poligon4Edge(1, 5, 6, 2) 'right
            .Add_Poligon4Edge(4, 0, 3, 7) 'left
        End With
        Return v_objMesh
    End Function 'CubeMesh

#End Region

#Region " Torus "

    ''' <summary>
    ''' Uses Details for both the ring count and the section point count; the radii default to
    ''' cstStartDimension.
    ''' </summary>
    Public Function Torus(ByVal Details As Integer, Optional ByVal RadiusInner As Single = cstStartDimension, Optional ByVal RadiusSection As Single = cstStartDimension, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = TorusMesh(Details, Details, RadiusInner, RadiusSection)
            m_PrObject3D.Name = "Torus"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(255, 128, 64))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Details sets the positions around the main ring and Details2 the points around each
    ''' cross-section; TorusCompute must run first because it sets m_NumParal and m_NumParal2.
    ''' </summary>
    Public Function TorusMesh(ByVal Details As Integer, ByVal Details2 As Integer, ByVal RadiusInner As Single, ByVal RadiusSection As Single) As N3DShape.Mesh
        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_Details2 = Details2
        m_NumFascia = 0
        m_NumParal = 0
        m_NumParal2 = 0
        TorusCompute(RadiusInner, RadiusSection, v_objMesh)
        TorusPointToPoly(v_objMesh)
        Return v_objMesh
    End Function 'TorusMesh
    ''' <summary>
    ''' Rejects radii below 1E-9, including zero and negatives, before any field is changed further.
    ''' Vertex m_NumParal2 × r + s is section point s of ring r.
    ''' </summary>
    Private Sub TorusCompute(ByVal RadiusInner As Single, ByVal RadiusSection As Single, ByRef v_objMesh As N3DShape.Mesh)
        If RadiusInner < 0.000000001! Or RadiusSection < 0.000000001! Then Throw New N3DException.Exception(New Exception("Parameter Error!"))

        Dim lAng As Single
        Dim lAng2 As Single
        Dim lAng2Tmp As Integer
        Dim iAng As Integer
        Dim sSection As Single
        Dim lTmp As Single
        Dim Variables() As Single
        Dim x As Single
        Dim y As Single
        Dim z As Single
        Dim NewX As Single

        'CALCULATE COUNT OF PRIMITIVES
        iAng = 35999 'maximum PolarAngle 
        ' Separate steps for the two directions; for example Details = 4 and Details2 = 8 give
        ' 9000 and 4500.
        lTmp = CSng(36000 / m_Details)
        sSection = CSng(36000 / m_Details2)
        ' Counts the positions with the same For loop the vertex pass uses, so the counts match
        ' the generated vertices even when 36000 does not divide evenly.
        For lAng = 0 To iAng Step lTmp
            m_NumParal += 1
        Next 'lAng
        'CALCULATE COUNT OF PRIMITIVES
        For lAng = 0 To iAng Step sSection
            m_NumParal2 += 1
        Next 'lAng

        lAng2Tmp = 0
        ReDim Variables(-1)
        For lAng = 0 To iAng Step lTmp
            For lAng2 = 0 To iAng Step sSection
                ' Point on a circle of radius RadiusSection / 3 in the X-Y plane; with the default
                ' 2000 that radius is about 666.67.
                x = -RadiusSection / 3 * N3DCos(CInt(CSng(lAng2 * m_lAngResPrimitives)))
                y = RadiusSection / 3 * N3DSin(CInt(CSng(lAng2 * m_lAngResPrimitives)))

                ' Moves the circle out by two thirds of RadiusInner (about 1333.33 by default),
                ' then turns it about the Y axis by the ring angle, leaving Y unchanged.
                NewX = (x + RadiusInner / 3 * 2)            'translation
                x = -NewX * N3DCos(CInt(CSng(lAng * m_lAngResPrimitives)))
                z = NewX * N3DSin(CInt(CSng(lAng * m_lAngResPrimitives)))

                ' Same doubling growth as the sphere buffer.
                If (lAng2Tmp + 2) > (Variables.Length - 1) Then ReDim Preserve Variables((lAng2Tmp + 2) * 2)
                Variables(lAng2Tmp) = x
                Variables(lAng2Tmp + 1) = y
                Variables(lAng2Tmp + 2) = z
                lAng2Tmp += 2 + 1
            Next 'lAng2
        Next 'lAng
        'NO FIRST AND NO LAST

        'LAST MESH
        ReDim Preserve Variables(lAng2Tmp - 1)
        v_objMesh.Add_Vertices(Variables)
        Erase Variables
    End Sub
    ''' <summary>
    ''' Writes exactly m_NumParal × m_NumParal2 quads, each joining two neighbouring points on one
    ''' ring to the same pair on the next. With 4 by 4 positions there are 16 vertices and 16 quads.
    ''' </summary>
    Private Sub TorusPointToPoly(ByRef v_objMesh As N3DShape.Mesh)
        ' The loop counters are Int16, so both counts must stay within Int16 range.
        Dim i As Int16
        Dim j As Int16
        Dim iPolyLast As Integer
        Dim Variables() As Integer
        iPolyLast = 0
        ReDim Variables(-1)
        ' Quads between ring i - 1 and ring i for section points j - 1 and j.
        For i = 1 To m_NumParal - 1
            For j = 1 To m_NumParal2 - 1
                If (iPolyLast + 4) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 4) * 2)
                Variables(iPolyLast + 0) = 4
                Variables(iPolyLast + 1) = m_NumParal2 * i + j - 1
                Variables(iPolyLast + 2) = m_NumParal2 * (i - 1) + j - 1
                Variables(iPolyLast + 3) = m_NumParal2 * (i - 1) + j
                Variables(iPolyLast + 4) = m_NumParal2 * i + j
                iPolyLast += 2 + 2 + 1
            Next 'j
            'LAST POLY FOR FASCIA
            If (iPolyLast + 4) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 4) * 2)
            Variables(iPolyLast + 0) = 4
            Variables(iPolyLast + 1) = m_NumParal2 * (i - 1)
            Variables(iPolyLast + 2) = m_NumParal2 * i
            Variables(iPolyLast + 3) = m_NumParal2 * i + m_NumParal2 - 1
            Variables(iPolyLast + 4) = m_NumParal2 * (i - 1) + m_NumParal2 - 1
            iPolyLast += 2 + 2 + 1
        Next ' i(lAng)
        'FIRST FASCIA
        For j = 1 To m_NumParal2 - 1
            If (iPolyLast + 4) > (Variables.Length - 1) Then ReDim Preserve Variables((iPolyLast + 4) * 2)
            Variables(iPolyLast + 0) = 4
            Variables(iPolyLast + 1) = m_NumParal2 * (m_NumParal - 1) + j
            Variables(iPolyLast + 2) = m_NumParal2 * 0 + j
            Variables(iPolyLast + 3) = m_NumParal2 * 0 + j - 1
            Variables(iPolyLast + 4) = m_NumParal2 * (m_NumParal - 1) + j - 1
            iPolyLast += 2 + 2 + 1
        Next 'j
        'LAST VERY POLY FOR LAST FASCIA
        ReDim Preserve Variables(iPolyLast + 4)
        Variables(iPolyLast + 0) = 4
        Variables(iPolyLast + 1) = m_NumParal2 - 1
        Variables(iPolyLast + 2) = m_NumParal2 * (m_NumParal - 1) + m_NumParal2 - 1
        Variables(iPolyLast + 3) = m_NumParal2 * (m_NumParal - 1)
        Variables(iPolyLast + 4) = 0
        iPolyLast += 2 + 2 + 1

        With v_objMesh
            .Add_Poligons(Variables)
            .Get_Surface(0, -1)
        End With 'v_ObjMesh
        Erase Variables
    End Sub


#End Region

#Region " SpherePerfect "

    ''' <summary>
    ''' The shape comes straight from N3DShape.Primitive.SpherePerfect; Details and the mesh helpers
    ''' play no part.
    ''' </summary>
    Public Function SpherePerfect(Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = New N3DShape.Primitive.SpherePerfect
            m_PrObject3D.Name = "PerfectSphere"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(128, 128, 64))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

#End Region

#Region " Nurbs "

    ''' <summary>
    ''' Fills a 4 by 4 grid of control points, passes all 16 to one NURBS patch built with Details,
    ''' and uses that patch as the shape.
    ''' </summary>
    Public Function PlaneNurbs(Optional ByVal Details As Integer = 16, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            'CREATE NURBS
            Dim myNurbs As New N3DShape.Nurbs(Details)
            Dim myPoints(3, 3) As Point3D
            Dim u As Integer
            Dim v As Integer
            Dim Dimension As Single = 4000
            Dim DimensionReal As Integer = CInt(Sqrt(4 ^ 2))
            Dim DimensionAdd2 As Single = Dimension / 3
            Dim DimensionDiv2 As Single = Dimension / 2
            ' X and Z run from -2000 to +2000 in thirds: u = 0, 1, 2, 3 give -2000, -667, 667 and
            ' 2000 after CLng rounds ±666.67.
            For u = 0 To 3
                For v = 0 To 3
                    ' Randomize with no argument reseeds from the system timer on every pass; only
                    ' Y takes a random value, in the range -2000 up to just below 2000.
                    Randomize()
                    myPoints(u, v).X = CLng(u * DimensionAdd2 - DimensionDiv2)
                    myPoints(u, v).Y = Rnd() * 4000 - 2000   'riduco per avere picchi al massimo
                    myPoints(u, v).Z = CLng(v * DimensionAdd2 - DimensionDiv2)
                Next 'v
            Next 'u
            ' Points are passed row by row, u outer and v inner.
            myNurbs.AddShape(myPoints(0, 0), myPoints(0, 1), myPoints(0, 2), myPoints(0, 3), _
                myPoints(1, 0), myPoints(1, 1), myPoints(1, 2), myPoints(1, 3), _
                myPoints(2, 0), myPoints(2, 1), myPoints(2, 2), myPoints(2, 3), _
                myPoints(3, 0), myPoints(3, 1), myPoints(3, 2), myPoints(3, 3))
            m_PrObject3D.Shape = myNurbs
            m_PrObject3D.Name = "Nurbs"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.Coral)
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' The file is read by NurbsLoadPts.Load; a missing or unreadable file surfaces as
    ''' N3DException.Exception.
    ''' </summary>
    Public Function LoadNurbs(ByVal strFileName As String, Optional ByVal Details As Integer = 16, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            Dim myNurbs As New N3DShape.NurbsLoadPts(Details)
            myNurbs.Load(strFileName)
            m_PrObject3D.Shape = myNurbs
            m_PrObject3D.Name = "LoadNurbs"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.DarkKhaki)
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

#End Region

#Region " GeoSphere "

    ''' <summary>
    ''' Details is the subdivision level and GeoType the base solid; both go to GeoSphereMesh.
    ''' </summary>
    Public Function GeoSphere(ByVal Details As Integer, ByVal GeoType As N3DGeoType, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = GeoSphereMesh(Details, GeoType)
            m_PrObject3D.Name = "GeoSphere"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(128, 255, 128))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Create3DObject must run before Get_PoligonSubdivision because it fills ArrayObject. Details
    ''' = 1 keeps the base triangles, and each extra level multiplies them by four, so an octa base
    ''' with Details = 3 gives 128 triangles.
    ''' </summary>
    Public Function GeoSphereMesh(ByVal Details As Integer, ByVal GeoType As N3DGeoType) As N3DShape.Mesh
        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_GeoType = GeoType
        Create3DObject()
        Get_PoligonSubdivision(v_objMesh, True)
        Return v_objMesh
    End Function 'GeoMesh
    ''' <summary>
    ''' Loads the chosen base solid into ArrayVertex, copies it into ArrayObject, and normalizes
    ''' every corner. A GeoType outside the enum loads nothing, and the loop at the end then reads
    ''' whatever ArrayObject already holds.
    ''' </summary>
    Private Sub Create3DObject()
        If m_GeoType = N3DGeoType.Geo_Tetra Then
            ' The bound is the last index, so 3 makes four triangles with fresh three-point
            ' arrays.
            SetPolyNumber(ArrayVertex, 3)
            ArrayVertex(0).PT(0).set_Values(-1.0!, -0.0000000672387!, -0.00140911)
            ArrayVertex(0).PT(1).set_Values(0.3333333!, -0.9428093!, -0.00140914)
            ArrayVertex(0).PT(2).set_Values(0.3333333!, 0.4714049!, 0.8150873!)
            ArrayVertex(1).PT(0).set_Values(-1.0!, -0.0000000672387!, -0.00140911)
            ArrayVertex(1).PT(1).set_Values(0.3333333!, 0.4714049!, 0.8150873!)
            ArrayVertex(1).PT(2).set_Values(0.3333333!, 0.4714037!, -0.8179058!)
            ArrayVertex(2).PT(0).set_Values(-1.0!, -0.0000000672387!, -0.00140911)
            ArrayVertex(2).PT(1).set_Values(0.3333333!, 0.4714037!, -0.8179058!)
            ArrayVertex(2).PT(2).set_Values(0.3333333!, -0.9428093!, -0.00140914)
            ArrayVertex(3).PT(0).set_Values(0.3333333!, -0.9428093!, -0.00140914)
            ArrayVertex(3).PT(1).set_Values(0.3333333!, 0.4714037!, -0.8179058!)
            ArrayVertex(3).PT(2).set_Values(0.3333333!, 0.4714049!, 0.8150873!)

            ' Assigning a pr_triangle copies the reference to its PT array, so each Poly(i) and
            ' ArrayVertex(i) share the same three points.
            SetPolyNumber(ArrayObject.Poly, 3)
            ArrayObject.Poly(0) = ArrayVertex(0)
            ArrayObject.Poly(1) = ArrayVertex(1)
            ArrayObject.Poly(2) = ArrayVertex(2)
            ArrayObject.Poly(3) = ArrayVertex(3)
            ArrayObject.NPoly = 4
        ElseIf m_GeoType = N3DGeoType.Geo_Octa Then
            SetPolyNumber(ArrayVertex, 7)
            ArrayVertex(0).PT(0).set_Values(-1!, -0.0000000672387!, -0.00140911!)
            ArrayVertex(0).PT(1).set_Values(0.0000000672981!, -1!, -0.00140911!)
            ArrayVertex(0).PT(2).set_Values(0.0000000672981!, 0.0000000673574!, 0.998591)
            ArrayVertex(1).PT(0).set_Values(-1!, -0.0000000672387!, -0.00140911)
            ArrayVertex(1).PT(1).set_Values(0.0000000672981!, 0.0000000673574!, 0.998591!)
            ArrayVertex(1).PT(2).set_Values(-0.0000000672981!, 1!, -0.00140925)
            ArrayVertex(2).PT(0).set_Values(-1!, -0.0000000672387!, -0.00140911)
            ArrayVertex(2).PT(1).set_Values(-0.0000000672981!, 1!, -0.00140925)
            ArrayVertex(2).PT(2).set_Values(-0.0000000672981!, -0.0000000672387!, -1.00141)
            ArrayVertex(3).PT(0).set_Values(-1!, -0.0000000672387!, -0.00140911)
            ArrayVertex(3).PT(1).set_Values(-0.0000000672981!, -0.0000000672387!, -1.00141)
            ArrayVertex(3).PT(2).set_Values(0.0000000672981!, -1!, -0.00140911!)
            ArrayVertex(4).PT(0).set_Values(1!, 0.0000000673574!, -0.00140925)
            ArrayVertex(4).PT(1).set_Values(0.0000000672981!, 0.0000000673574!, 0.998591!)
            ArrayVertex(4).PT(2).set_Values(0.0000000672981!, -1!, -0.00140911!)
            ArrayVertex(5).PT(0).set_Values(1!, 0.0000000673574!, -0.00140925)
            ArrayVertex(5).PT(1).set_Values(-0.0000000672981!, 1!, -0.00140925)
            ArrayVertex(5).PT(2).set_Values(0.0000000672981!, 0.0000000673574!, 0.998591)
            ArrayVertex(6).PT(0).set_Values(1!, 0.0000000673574!, -0.00140925)
            ArrayVertex(6).PT(1).set_Values(-0.0000000672981!, -0.0000000672387!, -1.00141)
            ArrayVertex(6).PT(2).set_Values(-0.0000000672981!, 1!, -0.00140925)
            ArrayVertex(7).PT(0).set_Values(1!, 0.0000000673574!, -0.00140925)
            ArrayVertex(7).PT(1).set_Values(0.0000000672981!, -1!, -0.00140911)
            ArrayVertex(7).PT(2).set_Values(-0.0000000672981!, -0.0000000672387!, -1.00141)

            SetPolyNumber(ArrayObject.Poly, 7)
            ArrayObject.Poly(0) = ArrayVertex(0)
            ArrayObject.Poly(1) = ArrayVertex(1)
            ArrayObject.Poly(2) = ArrayVertex(2)
            ArrayObject.Poly(3) = ArrayVertex(3)
            ArrayObject.Poly(4) = ArrayVertex(4)
            ArrayObject.Poly(5) = ArrayVertex(5)
            ArrayObject.Poly(6) = ArrayVertex(6)
            ArrayObject.Poly(7) = ArrayVertex(7)
            ArrayObject.NPoly = 8
        ElseIf m_GeoType = N3DGeoType.Geo_Icosa Then
            SetPolyNumber(ArrayVertex, 19)
            ArrayVertex(0).PT(0).set_Values(-10.63684!, 0!, -0.032807!)
            ArrayVertex(0).PT(1).set_Values(-4.75693!, -9.513861!, -0.032807!)
            ArrayVertex(0).PT(2).set_Values(-4.75693!, -2.939937!, 9.015408!)
            ArrayVertex(1).PT(0).set_Values(-10.63684!, 0!, -0.032807!)
            ArrayVertex(1).PT(1).set_Values(-4.75693!, -2.939937!, 9.015408!)
            ArrayVertex(1).PT(2).set_Values(-4.75693!, 7.696871!, 5.559298!)
            ArrayVertex(2).PT(0).set_Values(-10.63684!, 0!, -0.032807!)
            ArrayVertex(2).PT(1).set_Values(-4.75693!, 7.696871!, 5.559298!)
            ArrayVertex(2).PT(2).set_Values(-4.75693!, 7.696871!, -5.624906!)
            ArrayVertex(3).PT(0).set_Values(-10.63684!, 0!, -0.032807!)
            ArrayVertex(3).PT(1).set_Values(-4.75693!, 7.696871!, -5.624906!)
            ArrayVertex(3).PT(2).set_Values(-4.75693!, -2.939937!, -9.081021!)
            ArrayVertex(4).PT(0).set_Values(-10.63684!, 0!, -0.032807!)
            ArrayVertex(4).PT(1).set_Values(-4.75693!, -2.939937!, -9.081021!)
            ArrayVertex(4).PT(2).set_Values(-4.75693!, -9.513861!, -0.032807!)
            ArrayVertex(5).PT(0).set_Values(-4.75693!, -9.513861!, -0.032807!)
            ArrayVertex(5).PT(1).set_Values(4.75693!, -7.696877!, -5.624906!)
            ArrayVertex(5).PT(2).set_Values(4.75693!, -7.69687!, 5.559298!)
            ArrayVertex(6).PT(0).set_Values(-4.75693!, -2.939937!, 9.015408!)
            ArrayVertex(6).PT(1).set_Values(4.75693!, -7.69687!, 5.559298!)
            ArrayVertex(6).PT(2).set_Values(4.75693!, 2.939937!, 9.015408!)
            ArrayVertex(7).PT(0).set_Values(-4.75693!, 7.696871!, 5.559298!)
            ArrayVertex(7).PT(1).set_Values(4.75693!, 2.939937!, 9.015408!)
            ArrayVertex(7).PT(2).set_Values(4.75693!, 9.513861!, -0.032808!)
            ArrayVertex(8).PT(0).set_Values(-4.75693!, 7.696871!, -5.624906!)
            ArrayVertex(8).PT(1).set_Values(4.75693!, 9.513861!, -0.032808!)
            ArrayVertex(8).PT(2).set_Values(4.75693!, 2.939937!, -9.081021!)
            ArrayVertex(9).PT(0).set_Values(-4.75693!, -2.939937!, -9.081021!)
            ArrayVertex(9).PT(1).set_Values(4.75693!, 2.939937!, -9.081021!)
            ArrayVertex(9).PT(2).set_Values(4.75693!, -7.696877!, -5.624906!)
            ArrayVertex(10).PT(0).set_Values(4.75693!, -7.69687!, 5.559298!)
            ArrayVertex(10).PT(1).set_Values(-4.75693!, -2.939937!, 9.015408!)
            ArrayVertex(10).PT(2).set_Values(-4.75693!, -9.513861!, -0.032807!)
            ArrayVertex(11).PT(0).set_Values(4.75693!, 2.939937!, 9.015408!)
            ArrayVertex(11).PT(1).set_Values(-4.75693!, 7.696871!, 5.559298!)
            ArrayVertex(11).PT(2).set_Values(-4.75693!, -2.939937!, 9.015408!)
            ArrayVertex(12).PT(0).set_Values(4.75693!, 9.513861!, -0.032808!)
            ArrayVertex(12).PT(1).set_Values(-4.75693!, 7.696871!, -5.624906!)
            ArrayVertex(12).PT(2).set_Values(-4.75693!, 7.696871!, 5.559298!)
            ArrayVertex(13).PT(0).set_Values(4.75693!, 2.939937!, -9.081021!)
            ArrayVertex(13).PT(1).set_Values(-4.75693!, -2.939937!, -9.081021!)
            ArrayVertex(13).PT(2).set_Values(-4.75693!, 7.696871!, -5.624906!)
            ArrayVertex(14).PT(0).set_Values(4.75693!, -7.696877!, -5.624906!)
            ArrayVertex(14).PT(1).set_Values(-4.75693!, -9.513861!, -0.032807!)
            ArrayVertex(14).PT(2).set_Values(-4.75693!, -2.939937!, -9.081021!)
            ArrayVertex(15).PT(0).set_Values(10.63684!, 0!, -0.032807!)
            ArrayVertex(15).PT(1).set_Values(4.75693!, 2.939937!, 9.015408!)
            ArrayVertex(15).PT(2).set_Values(4.75693!, -7.69687!, 5.559298!)
            ArrayVertex(16).PT(0).set_Values(10.63684!, 0!, -0.032807!)
            ArrayVertex(16).PT(1).set_Values(4.75693!, 9.513861!, -0.032808!)
            ArrayVertex(16).PT(2).set_Values(4.75693!, 2.939937!, 9.015408!)
            ArrayVertex(17).PT(0).set_Values(10.63684!, 0!, -0.032807!)
            ArrayVertex(17).PT(1).set_Values(4.75693!, 2.939937!, -9.081021!)
            ArrayVertex(17).PT(2).set_Values(4.75693!, 9.513861!, -0.032808!)
            ArrayVertex(18).PT(0).set_Values(10.63684!, 0!, -0.032807!)
            ArrayVertex(18).PT(1).set_Values(4.75693!, -7.696877!, -5.624906!)
            ArrayVertex(18).PT(2).set_Values(4.75693!, 2.939937!, -9.081021!)
            ArrayVertex(19).PT(0).set_Values(10.63684!, 0!, -0.032807!)
            ArrayVertex(19).PT(1).set_Values(4.75693!, -7.69687!, 5.559298!)
            ArrayVertex(19).PT(2).set_Values(4.75693!, -7.696877!, -5.624906!)

            SetPolyNumber(ArrayObject.Poly, 19)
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
        End If

        ' Runs after the copies, so the shared points in ArrayVertex are normalized as well.
        For i As Integer = 0 To ArrayObject.NPoly - 1
            For j As Integer = 0 To 2
                ArrayObject.Poly(i).PT(j).Normalize()
            Next
        Next
    End Sub
    ''' <summary>
    ''' Subdivides ArrayObject m_Details - 1 times, flattens the triangles into a point list, merges
    ''' points closer than 0.001, renumbers the survivors, scales them by 2000 and writes them to
    ''' objMesh. ArrayObject itself is not modified.
    ''' </summary>
    Private Sub Get_PoligonSubdivision(ByRef objMesh As N3DShape.Mesh, ByVal bNormalize As Boolean)
        'Output object objMesh
        Dim A As Point3D
        Dim B As Point3D
        Dim C As Point3D
        Dim ArrayTemp1 As pr_object
        Dim ArrayTemp2 As pr_object
        Dim p As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim n As Integer
        Dim aPoint3D() As Point3D
        Dim nPoint As Integer
        Dim n2 As Integer
        Dim Tmp As pr_triangle
        Dim iPoly As Integer
        Dim aPoly() As pr_Poly

        Dim aPoint3DX() As Point3D
        Dim bVertex() As Boolean
        Dim aVertices() As Single
        Dim aPoligons() As Integer

        ReDim ArrayTemp1.Poly(-1)
        ReDim ArrayTemp2.Poly(-1)
        Tmp = pr_triangle.GetDefault
        ReDim aPoint3D(-1)
        ReDim aPoly(-1)
        ReDim aVertices(-1)
        ReDim aPoligons(-1)
        ' A structure copy; ArrayTemp1.Poly is later replaced, never written through, so the base
        ' solid survives.
        ArrayTemp1 = ArrayObject
        ' Each pass turns every triangle into four; Details of 1 or less skips the loop and keeps
        ' the base solid.
        For p = 1 To m_Details - 1  'del poligono
            'Calculate length number of poligons
            ArrayTemp2.NPoly = ArrayTemp1.NPoly * 4
            ' Fresh triangles for every slot, so Set_Values below never writes into a point array
            ' shared with the previous level.
            SetPolyNumber(ArrayTemp2.Poly, ArrayTemp2.NPoly - 1)

            'Calculate number of verticex for every poligon (3 for design)
            For i = 0 To ArrayTemp1.NPoly - 1
                Tmp = ArrayTemp1.Poly(i)
                ' Midpoints of the three edges: A on edge 0-2, B on edge 0-1 and C on edge 1-2.
                A = Point3D.MidPoint(Tmp.PT(0), Tmp.PT(2))
                B = Point3D.MidPoint(Tmp.PT(0), Tmp.PT(1))
                C = Point3D.MidPoint(Tmp.PT(1), Tmp.PT(2))
                ' Normalizing the new midpoints, as the base corners were normalized, keeps each
                ' level on the same surface as the base solid.
                If bNormalize Then    'only for sphere
                    A.Normalize()
                    B.Normalize()
                    C.Normalize()
                End If
                ' Children of triangle i take slots 4i to 4i + 3: three corner triangles and the
                ' middle one (A, B, C).
                k = i * 4
                ArrayTemp2.Poly(k).Set_Values(Tmp.PT(0), B, A)
                ArrayTemp2.Poly(k + 1).Set_Values(B, Tmp.PT(1), C)
                ArrayTemp2.Poly(k + 2).Set_Values(A, B, C)
                ArrayTemp2.Poly(k + 3).Set_Values(A, C, Tmp.PT(2))
            Next 'i

            'the verticex and poligons number increase "p" times
            If p > 1 Then ArrayTemp1.Poly = Nothing
            ArrayTemp1.NPoly = ArrayTemp2.NPoly
            ' Clone copies the array of structures, but each element still refers to the PT array
            ' created by SetPolyNumber; the next SetPolyNumber call builds new arrays, so the
            ' levels do not overwrite each other.
            ArrayTemp1.Poly = CType(ArrayTemp2.Poly.Clone, pr_triangle())

        Next 'p

        'End subdivision
        'Write all shape in objMesh
        nPoint = 0
        iPoly = 0
        For i = 0 To ArrayTemp1.NPoly - 1
            'poligono i
            For j = 0 To 2
                'adding the vector to end array (on the matrix)
                nPoint += 1
                If (nPoint - 1) > (aPoint3D.Length - 1) Then ReDim Preserve aPoint3D(((nPoint - 1) * 2))
                aPoint3D(nPoint - 1) = ArrayTemp1.Poly(i).PT(j)
            Next 'j

            'adding the edges to end array (on the matrix)
            iPoly += 1
            If (iPoly - 1) > (aPoly.Length - 1) Then ReDim Preserve aPoly(((iPoly - 1) * 2))
            k = i * 3
            aPoly(iPoly - 1).Set_Values(k, k + 1, k + 2)
        Next

        'ELIMINATE REPLICATION POINTS
        'end cycle with less number of points
        ReDim Preserve aPoint3D(nPoint - 1)
        ReDim Preserve aPoly(iPoly - 1)
        'Create boolean array
        ReDim bVertex(aPoint3D.Length)
        'Search replication points
        For p = 0 To aPoint3D.Length - 1
            'The element jump to point elimination  
            If bVertex(p) = False Then
                For j = 0 To aPoint3D.Length - 1
                    If bVertex(j) = False AndAlso p <> j Then
                        If Point3D.Distance(aPoint3D(p), aPoint3D(j)) <= 0.001! Then
                            bVertex(j) = True
                            'First argument is changed by substitution (new value)
                            'Second argument is value don't change. (search value)
                            For k = 0 To aPoly.Length - 1
                                aPoly(k).UnionVertex(p, j)
                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' Renumbers the surviving points 0, 1, 2 in ascending order. Each new index is at most the
        ' old one, and each smaller old index has already been remapped, so UnionVertex never
        ' mistakes a new index for an old one.
        n2 = -1
        ReDim aPoint3DX(0)
        For i = 0 To aPoint3D.Length - 1
            If bVertex(i) = False Then
                n2 += 1
                If n2 > (aPoint3DX.Length - 1) Then ReDim Preserve aPoint3DX(n2 * 2)
                aPoint3DX(n2) = aPoint3D(i)
                For k = 0 To aPoly.Length - 1
                    aPoly(k).UnionVertex(n2, i)
                Next
            End If
        Next
        ReDim Preserve aPoint3DX(n2)

        ' Writes the surviving points scaled by 2000, three values each, so geodesic spheres match
        ' the size of the other shapes.
        n = 0
        For i = 0 To aPoint3DX.Length - 1
            If (n + 2) > (aVertices.Length - 1) Then ReDim Preserve aVertices((n + 2) * 2)
            n2 = i
            aVertices(n) = CSng((aPoint3DX(n2).X * cstStartDimension))
            aVertices(n + 1) = CSng((aPoint3DX(n2).Y * cstStartDimension))
            aVertices(n + 2) = CSng((aPoint3DX(n2).Z * cstStartDimension))
            n += 2 + 1
        Next
        'last point
        ReDim Preserve aVertices(n - 1)
        objMesh.Add_Vertices(aVertices)

        'WRITE POLYGONS
        'with triangle (only triangle)
        'For each triangle write number of points of poligon (3)
        'and then the vertices of the poligon
        n = 0
        ' Every polygon is a triangle, so each entry is 3 followed by its renumbered indices; a
        ' tetra base with Details = 1 gives 12 points merged to 4 and 4 triangles.
        For i = 0 To iPoly - 1
            If (n + 3) > (aPoligons.Length - 1) Then ReDim Preserve aPoligons((n + 3) * 2)
            aPoligons(n) = 3
            n2 = i
            aPoligons(n + 1) = aPoly(n2).A
            aPoligons(n + 2) = aPoly(n2).B
            aPoligons(n + 3) = aPoly(n2).C
            n += 3 + 1
        Next
        ReDim Preserve aPoligons(n - 1) 'last poligon
        With objMesh
            .Add_Poligons(aPoligons)
            .Get_Surface(0, -1)
        End With 'Mesh
        Erase aVertices, aPoligons
    End Sub
    ''' <summary>
    ''' Bound is the last index, so the array gets Bound + 1 elements, and each one is replaced by
    ''' GetDefault so its PT array exists before use.
    ''' </summary>
    Private Sub SetPolyNumber(ByRef arPoly() As pr_triangle, ByVal Bound As Integer)
        ReDim arPoly(Bound)
        For i As Integer = 0 To Bound
            arPoly(i) = pr_triangle.GetDefault  'I initialize each array element by a new object to avoid an conflact for not instancing
        Next
    End Sub

#End Region

#Region " Cone "

    ''' <summary>
    ''' Same pattern as Sphere, with the mesh from ConeMesh.
    ''' </summary>
    Public Function Cone(ByVal Details As Integer, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = ConeMesh(Details)
            m_PrObject3D.Name = "Cone"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(128, 128, 192))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Vertex 0 is the base centre, vertices 1 to m_NumParal form the base ring at Y = -2000, and
    ''' the apex at Y = +2000 comes last. With Details = 4 the apex is vertex 5 and there are 8
    ''' triangles.
    ''' </summary>
    Public Function ConeMesh(ByVal Details As Integer) As N3DShape.Mesh
        Dim IndexPole1 As Integer
        Dim IndexPole2 As Integer
        Dim iPoly As Integer
        Dim i As Single
        Dim iAng As Integer
        Dim lTmp As Single
        Dim ArrayPoly() As Integer

        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_NumFascia = 0
        m_NumParal = 0
        iAng = 35999      'one cycle PolarAngle
        lTmp = CSng(36000 / m_Details)
        ' Counts the ring points with the same loop that generates them, so the polygon indices
        ' below fit the vertex list.
        For i = 0 To iAng Step lTmp
            m_NumParal += 1
        Next

        ' This local array hides the class field of the same name, so the geodesic work data is
        ' untouched and Erase below clears only the local.
        Dim ArrayVertex() As Single
        iPoly = 0
        ReDim Preserve ArrayVertex(iPoly + 2)
        ArrayVertex(iPoly + 0) = 0 'X
        ArrayVertex(iPoly + 1) = -cstStartDimension 'Y
        ArrayVertex(iPoly + 2) = 0 'Z
        iPoly = iPoly + 2 + 1
        For i = 0 To iAng Step lTmp
            If (iPoly + 2) > (ArrayVertex.Length - 1) Then ReDim Preserve ArrayVertex((iPoly + 2) * 2)
            ArrayVertex(iPoly + 0) = -cstStartDimension * N3DSin(CInt(CSng(i * m_lAngResPrimitives)))     'X
            ArrayVertex(iPoly + 1) = -cstStartDimension  'Y
            ArrayVertex(iPoly + 2) = cstStartDimension * N3DCos(CInt(CSng(i * m_lAngResPrimitives)))      'Z
            iPoly = iPoly + 2 + 1
        Next
        ReDim Preserve ArrayVertex(iPoly + 2)
        ArrayVertex(iPoly + 0) = 0 'X
        ArrayVertex(iPoly + 1) = cstStartDimension 'Y
        ArrayVertex(iPoly + 2) = 0 'Z
        iPoly = iPoly + 2 + 1
        v_objMesh.Add_Vertices(ArrayVertex)
        ' The apex is the last vertex, because the mesh was new and empty before Add_Vertices.
        IndexPole1 = CInt(v_objMesh.VerticesCount - 1)

        'FIRST FASCIA
        ReDim ArrayPoly(-1)
        iPoly = 0
        ' Base fan: ring points i and i + 1 with the centre; with Details = 4 these are 1-2-0,
        ' 2-3-0 and 3-4-0.
        For i = 1 To m_NumParal - 1
            If (iPoly + 3) > (ArrayPoly.Length - 1) Then ReDim Preserve ArrayPoly((iPoly + 3) * 2)
            ArrayPoly(iPoly + 0) = 3
            ArrayPoly(iPoly + 1) = CInt(i) 'vertex, this point
            ArrayPoly(iPoly + 2) = CInt(i + 1) 'vertex, next point
            ArrayPoly(iPoly + 3) = 0 'vertex, other point 
            iPoly = iPoly + 3 + 1
        Next
        'LAST POLY FOR FASCIA
        ReDim Preserve ArrayPoly(iPoly + 3)
        ArrayPoly(iPoly + 0) = 3
        ArrayPoly(iPoly + 1) = 0           'vertex, this point
        ArrayPoly(iPoly + 2) = CInt(m_NumParal)  'vertex, next point
        ArrayPoly(iPoly + 3) = 1       'vertex, other point 'iP_=iP in first fascia
        iPoly = iPoly + 3 + 1
        ' iPoly is a multiple of 4 here, so the division is exact and gives the index of the last
        ' base triangle; with Details = 4 that is 3.
        IndexPole2 = iPoly / (3 + 1) - 1
        'OTHER POLY
        'OTHER FASCIA
        For i = 1 To m_NumParal - 1
            ReDim Preserve ArrayPoly(iPoly + 3)
            ArrayPoly(iPoly + 0) = 3
            ArrayPoly(iPoly + 1) = CInt(IndexPole1)            'first parallel, this point
            ArrayPoly(iPoly + 2) = CInt(i + 1)  'first parallel, other point
            ArrayPoly(iPoly + 3) = CInt(i)            'second parallel, first point 
            iPoly = iPoly + 3 + 1
        Next 'i
        'LAST VERY POLY FOR LAST FASCIA
        ReDim Preserve ArrayPoly(iPoly + 3)
        ArrayPoly(iPoly + 0) = 3
        ArrayPoly(iPoly + 1) = 1                'vertex, this point
        ArrayPoly(iPoly + 2) = CInt(m_NumParal)           'vertex, next point
        ArrayPoly(iPoly + 3) = CInt(IndexPole1)                 'vertex, other point
        iPoly = iPoly + 3 + 1
        With v_objMesh
            .Add_Poligons(ArrayPoly)
            ' Two polygon ranges: 0 to IndexPole2 holds the base, and the rest up to -1 holds the
            ' sides.
            .Get_Surface(0, IndexPole2)
            .Get_Surface(IndexPole2 + 1, -1)
        End With
        Erase ArrayVertex, ArrayPoly
        Return v_objMesh
    End Function   '<-ConeMesh

#End Region

#Region " Cylinder "

    ''' <summary>
    ''' Same pattern as Sphere, with the mesh from CylinderMesh.
    ''' </summary>
    Public Function Cylinder(ByVal Details As Integer, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = CylinderMesh(Details)
            m_PrObject3D.Name = "Cylinder"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(0, 128, 192))
            Return m_PrObject3D

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' Vertex 0 is the top centre, 1 to N the top ring, N + 1 the bottom centre and N + 2 to 2N + 1
    ''' the bottom ring. With Details = 4 that gives 10 vertices and 12 polygons: 4 top, 4 bottom
    ''' and 4 side quads.
    ''' </summary>
    Public Function CylinderMesh(ByVal Details As Integer) As N3DShape.Mesh
        Dim IndexParal1 As Integer
        Dim IndexPole1 As Integer
        Dim IndexPole2 As Integer
        Dim iPoly As Integer
        Dim i As Single
        Dim iAng As Integer
        Dim lTmp As Single
        Dim ArrayPoly() As Integer

        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_NumFascia = 0
        m_NumParal = 0
        iAng = 35999      'one cycle PolarAngle
        lTmp = CSng(36000 / m_Details)
        ' Ring size counted with the same loop used for both rings, so both rings hold m_NumParal
        ' points.
        For i = 0 To iAng Step lTmp
            m_NumParal += 1
        Next

        Dim ArrayVertex() As Single
        iPoly = 0
        ReDim Preserve ArrayVertex(iPoly + 2)
        ArrayVertex(iPoly + 0) = 0 'X
        ArrayVertex(iPoly + 1) = cstStartDimension 'Y
        ArrayVertex(iPoly + 2) = 0 'Z
        iPoly = iPoly + 2 + 1
        'FIRST FASCIA
        'THIS POINT
        For i = 0 To iAng Step lTmp
            If (iPoly + 2) > (ArrayVertex.Length - 1) Then ReDim Preserve ArrayVertex((iPoly + 2) * 2)
            ArrayVertex(iPoly + 0) = -cstStartDimension * N3DSin(CInt(CSng(i * m_lAngResPrimitives)))     'X
            ArrayVertex(iPoly + 1) = cstStartDimension  'Y
            ArrayVertex(iPoly + 2) = cstStartDimension * N3DCos(CInt(CSng(i * m_lAngResPrimitives)))      'Z
            iPoly = iPoly + 2 + 1
        Next
        ' Each vertex takes three values, so this is the vertex count so far, which is the index
        ' the bottom centre is about to take (N + 1).
        IndexParal1 = iPoly / (2 + 1)

        'OTHER PARALLEL
        'THIS POINT
        ReDim Preserve ArrayVertex(iPoly + 2)
        ArrayVertex(iPoly + 0) = 0 'X
        ArrayVertex(iPoly + 1) = -cstStartDimension 'Y
        ArrayVertex(iPoly + 2) = 0 'Z
        iPoly = iPoly + 2 + 1
        For i = 0 To iAng Step lTmp
            If (iPoly + 2) > (ArrayVertex.Length - 1) Then ReDim Preserve ArrayVertex((iPoly + 2) * 2)
            ArrayVertex(iPoly + 0) = -cstStartDimension * N3DSin(CInt(CSng(i * m_lAngResPrimitives)))     'X
            ArrayVertex(iPoly + 1) = -cstStartDimension  'Y
            ArrayVertex(iPoly + 2) = cstStartDimension * N3DCos(CInt(CSng(i * m_lAngResPrimitives)))      'Z
            iPoly = iPoly + 2 + 1
        Next
        ' Trims to exactly three values per vertex.
        ReDim Preserve ArrayVertex(iPoly - 1)
        v_objMesh.Add_Vertices(ArrayVertex)

        'FIRST FASCIA
        ReDim ArrayPoly(-1)
        iPoly = 0
        ' Top cap fan from centre 0; the wrap triangle follows the loop.
        For i = 1 To m_NumParal - 1
            If (iPoly + 3) > (ArrayPoly.Length - 1) Then ReDim Preserve ArrayPoly((iPoly + 3) * 2)
            ArrayPoly(iPoly + 0) = 3
            ArrayPoly(iPoly + 1) = 0 'vertex, this point
            ArrayPoly(iPoly + 2) = CInt(i + 1) 'vertex, next point
            ArrayPoly(iPoly + 3) = CInt(i) 'vertex, other point 
            iPoly = iPoly + 3 + 1
        Next
        'LAST POLY FOR FASCIA
        ReDim Preserve ArrayPoly(iPoly + 3)
        ArrayPoly(iPoly + 0) = 3
        ArrayPoly(iPoly + 1) = 1           'vertex, this point
        ArrayPoly(iPoly + 2) = CInt(m_NumParal)  'vertex, next point
        ArrayPoly(iPoly + 3) = 0       'vertex, other point 'iP_=iP in first fascia
        iPoly = iPoly + 3 + 1
        ' Index of the last top-cap triangle, N - 1; iPoly is a multiple of 4 here, so the
        ' division is exact.
        IndexPole2 = iPoly / (3 + 1) - 1
        'OTHER POLY
        'OTHER FASCIA
        For i = 1 To m_NumParal - 1
            If (iPoly + 3) > (ArrayPoly.Length - 1) Then ReDim Preserve ArrayPoly((iPoly + 3) * 2)
            ArrayPoly(iPoly + 0) = 3
            ArrayPoly(iPoly + 1) = CInt(IndexParal1 + i)            'first parallel, this point
            ArrayPoly(iPoly + 2) = CInt(IndexParal1 + i + 1)  'first parallel, other point
            ArrayPoly(iPoly + 3) = CInt(IndexParal1)            'second parallel, first point 
            iPoly = iPoly + 3 + 1
        Next 'i
        'LAST POLY FOR SECOND FASCIA
        ReDim Preserve ArrayPoly(iPoly + 3)
        ArrayPoly(iPoly + 0) = 3
        ArrayPoly(iPoly + 1) = CInt(IndexParal1)               'vertex, this point
        ArrayPoly(iPoly + 2) = CInt(IndexParal1 + m_NumParal) 'vertex, next point
        ArrayPoly(iPoly + 3) = CInt((IndexParal1 + 1))        'vertex, other point
        iPoly = iPoly + 3 + 1
        ' Index of the last bottom-cap triangle, 2N - 1; iPoly is still a multiple of 4.
        IndexPole1 = iPoly / (3 + 1) - 1
        'SIDE FASCIA
        For i = 1 To m_NumParal - 1
            If (iPoly + 4) > (ArrayPoly.Length - 1) Then ReDim Preserve ArrayPoly((iPoly + 4) * 2)
            ArrayPoly(iPoly + 0) = 4
            ArrayPoly(iPoly + 1) = CInt(IndexParal1 + i + 1)         'vertex, this point
            ArrayPoly(iPoly + 2) = CInt(IndexParal1 + i)             'vertex, previous point
            ArrayPoly(iPoly + 3) = CInt(i)                           'vertex, next point
            ArrayPoly(iPoly + 4) = CInt(i + 1)                       'vertex, other point
            iPoly = iPoly + 4 + 1
        Next
        'LAST POLY FOR LAST FASCIA
        ReDim Preserve ArrayPoly(iPoly + 4)
        ArrayPoly(iPoly + 0) = 4
        ArrayPoly(iPoly + 1) = CInt(IndexParal1 - 1)                      'vertex, this point
        ArrayPoly(iPoly + 2) = 1            'vertex, previous point
        ArrayPoly(iPoly + 3) = CInt((m_NumParal + 2))  'vertex, next point
        ArrayPoly(iPoly + 4) = CInt((m_NumParal + IndexParal1))  'vertex, other point
        iPoly = iPoly + 4 + 1

        With v_objMesh
            .Add_Poligons(ArrayPoly)
            ' Three polygon ranges: top cap, bottom cap, and the side quads up to -1.
            .Get_Surface(0, IndexPole2)
            .Get_Surface(IndexPole2 + 1, IndexPole1)
            .Get_Surface(IndexPole1 + 1, -1)
        End With
        Erase ArrayVertex, ArrayPoly
        Return v_objMesh
    End Function '<- CreateCylinder  

#End Region

#Region " Disc "

    ''' <summary>
    ''' Same pattern as Sphere, with the mesh from DiscMesh.
    ''' </summary>
    Public Function Disc(ByVal Details As Integer, Optional ByRef m_PrObject3D As N3DInstance.Object = Nothing) As N3Dv1.N3DInstance.Object
        Try
            If m_PrObject3D Is Nothing Then m_PrObject3D = New N3Dv1.N3DInstance.Object
            m_PrObject3D.Shape = DiscMesh(Details)
            m_PrObject3D.Name = "Disc"
            m_PrObject3D.Color = New N3DColor.ColorF(System.Drawing.Color.FromArgb(160, 160, 50))
            Return m_PrObject3D
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function


    ''' <summary>
    ''' A flat disc in the Y = 0 plane: vertex 0 is the centre and 1 to m_NumParal the rim, joined
    ''' by a fan of m_NumParal triangles.
    ''' </summary>
    Public Function DiscMesh(ByVal Details As Integer) As N3DShape.Mesh
        Dim iPoly As Integer
        Dim i As Single
        Dim iAng As Integer
        Dim lTmp As Single
        Dim ArrayPoly() As Integer
        Dim ArraySections() As Single

        Dim v_objMesh As New N3DShape.Mesh
        m_Details = Details
        m_NumFascia = 0
        m_NumParal = 0
        iAng = 35999      'one cycle PolarAngle
        lTmp = CSng(36000 / m_Details)
        For i = 0 To iAng Step lTmp
            m_NumParal += 1
        Next

        ' The centre goes first, so rim point k has index k, matching the indices used in the fan.
        iPoly = 0
        ReDim Preserve ArraySections(iPoly + 2)
        ArraySections(iPoly + 0) = 0 'X
        ArraySections(iPoly + 1) = 0 'Y
        ArraySections(iPoly + 2) = 0 'Z
        iPoly = iPoly + 2 + 1
        For i = 0 To iAng Step lTmp
            If (iPoly + 2) > (ArraySections.Length - 1) Then ReDim Preserve ArraySections((iPoly + 2) * 2)
            ArraySections(iPoly + 0) = -cstStartDimension * N3DSin(CInt(CSng(i * m_lAngResPrimitives)))     'X
            ArraySections(iPoly + 1) = 0  'Y
            ArraySections(iPoly + 2) = cstStartDimension * N3DCos(CInt(CSng(i * m_lAngResPrimitives)))      'Z
            iPoly = iPoly + 2 + 1
        Next
        ReDim Preserve ArraySections(iPoly - 1)
        v_objMesh.Add_Vertices(ArraySections)
        ReDim ArrayPoly(-1)
        iPoly = 0
        ' Fan from the centre; each triangle lists 0, then point i + 1, then point i, the same
        ' order as the cylinder's top cap.
        For i = 1 To m_NumParal - 1
            If (iPoly + 3) > (ArrayPoly.Length - 1) Then ReDim Preserve ArrayPoly((iPoly + 3) * 2)
            ArrayPoly(iPoly + 0) = 3
            ArrayPoly(iPoly + 1) = 0 'vertex, this point
            ArrayPoly(iPoly + 2) = CInt(i + 1)          'vertex, next point
            ArrayPoly(iPoly + 3) = CInt(i) 'vertex, other point 
            iPoly = iPoly + 3 + 1
        Next
        'LAST POLY FOR FASCIA
        ReDim Preserve ArrayPoly(iPoly + 3)
        ArrayPoly(iPoly + 0) = 3
        ArrayPoly(iPoly + 1) = 1           'vertex, this point
        ArrayPoly(iPoly + 2) = CInt(m_NumParal)  'vertex, next point
        ArrayPoly(iPoly + 3) = 0       'vertex, other point 'iP_=iP in first fascia
        iPoly = iPoly + 3 + 1
        With v_objMesh
            .Add_Poligons(ArrayPoly)
            ' The whole disc is one polygon range.
            .Get_Surface(0, -1)
        End With
        Erase ArraySections, ArrayPoly
        Return v_objMesh
    End Function  '<-DiscMesh

#End Region


End Class 'Primitive.cls
