' Builds a closed cylinder mesh centred on the origin, with radius and half-height 2000, whose
' roundness is set by Details. The mesh is rebuilt every time Details is assigned, which both
' constructors and ReadAttributes do. BuildCylinder writes a flat vertex array (top centre, top
' ring, bottom centre, bottom ring) and passes it to Add_Vertices. It then writes a flat polygon
' array of count-prefixed index lists for the top cap, bottom cap and side, passes it to
' Add_Poligons and groups the three parts with Get_Surface. The XML methods store and restore only
' the details attribute around the base class's own attributes.
Imports N3Dv1.N3DXML

Namespace N3DShape.Primitive
Public Class Cylinder
    Inherits Mesh

    ''' <summary>
    ''' Ring segment count as stored after Clamp, and the value serialized as "details".
    ''' </summary>
    Private m_Details As Integer

    Private Const cstStartDimension As Integer = 2000
    'Risoluzione migliore = valori di multipli interi ma inferiori a 100
    Private Const cstResPrimitives As Integer = 100

    ''' <summary>
    ''' These are shared by every Cylinder instance, not kept per object. BuildCylinder resets them
    ''' at the start of each build and uses m_NumParal as the ring vertex count N in all the index
    ''' arithmetic below.
    ''' </summary>
    Private Shared m_NumFascia, m_NumParal As Integer
    Private Shared m_lAngResPrimitives As Integer

    Public Sub New()
        ' The name is set before Details because BuildCylinder saves m_Name, calls Clear and then
        ' restores it, so the name survives the rebuild.
        m_Name = "Cylinder"
        'Non lo dovrebbe fare il costruttore di default!!!
        Me.Details = 16
    End Sub
    Public Sub New(ByVal v_Details As Integer)
        m_Name = "Cylinder"
        'Lo chiamiamo esplicitamente perchè così facendo espandiamo il Vertex_Buffer
        Me.Details = v_Details
    End Sub

    ''' <summary>
    ''' Assigning stores the value returned by Clamp with bounds 3 and 65536 and regenerates all
    ''' geometry at once, so the getter returns that stored value rather than the raw input.
    ''' </summary>
    Public Property Details() As Integer
        Get
            Details = m_Details
        End Get
        Set(ByVal value As Integer)
            m_Details = Clamp(value, 3, 65536)
            BuildCylinder(m_Details)
        End Set
    End Property

    Private Sub BuildCylinder(ByVal v_Details As Integer)
        Dim lIniVertici, lFinVertici, lNumVertici As Integer
        Dim lFinPolFascia, lNumPolFascia As Integer
        Dim lFinPolFondo As Integer
        Dim i As Single
        Dim lPol() As Integer
        Dim l_Vertices() As Single

        Dim l_Name As String

        l_Name = m_Name
        Me.Clear()
        m_Name = l_Name

        m_lAngResPrimitives = 1

        m_NumFascia = 0
        m_NumParal = 0

        lFinVertici = 35999
        ' The angle argument runs from 0 to 35999 in steps of 36000 / Details. For Details 16 the
        ' step is 2250, giving angles 0, 2250, … 33750 and N = 16.
        Dim lNumStepVertici As Single = 36000 / v_Details

        ' N is counted with the same Single loop as the two ring loops, so it equals the number of
        ' ring vertices actually emitted even when the step is not a whole number.
        For i = 0 To lFinVertici Step lNumStepVertici
            'Calcola il numero di paralleli
            m_NumParal = m_NumParal + 1
        Next i

        'Spina.
        lNumVertici = 0
        ' Vertex 0 is the top centre. Each vertex takes three consecutive Singles (x, y, z).
        ReDim Preserve l_Vertices(0 To lNumVertici + 2)
        l_Vertices(lNumVertici) = 0
        l_Vertices(lNumVertici + 1) = cstStartDimension
        l_Vertices(lNumVertici + 2) = 0
        lNumVertici = lNumVertici + 3

        For i = 0 To lFinVertici Step lNumStepVertici
            ' The array doubles when the next triple would not fit, and it is trimmed to its exact
            ' size once all vertices are written.
            If lNumVertici + 2 > l_Vertices.Length - 1 Then
                ReDim Preserve l_Vertices(0 To (lNumVertici + 2) * 2)
            End If
            ' Top ring vertices 1..N lie at y = 2000, with x = -2000·sin and z = 2000·cos of the
            ' angle.
            l_Vertices(lNumVertici) = -cstStartDimension * N3DSin(i * m_lAngResPrimitives)
            l_Vertices(lNumVertici + 1) = cstStartDimension
            l_Vertices(lNumVertici + 2) = cstStartDimension * N3DCos(i * m_lAngResPrimitives)
            lNumVertici = lNumVertici + 3
        Next i

        'Per definire la numerazione dei fondi utilizziamo l'indice lIniVertici 
        lIniVertici = lNumVertici / 3
        '
        ReDim Preserve l_Vertices(0 To lNumVertici + 2)
        ' lIniVertici = N + 1 is the index of this bottom centre vertex. The bottom ring follows
        ' at N+2..2N+1, so N = 16 gives 34 vertices.
        l_Vertices(lNumVertici) = 0
        l_Vertices(lNumVertici + 1) = -cstStartDimension
        l_Vertices(lNumVertici + 2) = 0
        lNumVertici = lNumVertici + 3
        '
        For i = 0 To lFinVertici Step lNumStepVertici
            If lNumVertici + 2 > l_Vertices.Length - 1 Then ReDim Preserve l_Vertices(0 To (lNumVertici + 2) * 2)
            l_Vertices(lNumVertici) = -cstStartDimension * N3DSin(i * m_lAngResPrimitives)
            l_Vertices(lNumVertici + 1) = -cstStartDimension
            l_Vertices(lNumVertici + 2) = cstStartDimension * N3DCos(i * m_lAngResPrimitives)
            lNumVertici = lNumVertici + 3
        Next i

        'Inserisce i vertici
        ReDim Preserve l_Vertices(0 To lNumVertici - 1)
        Me.Add_Vertices(l_Vertices)
        '---------------------------------------------------------------------------------------
        'I POLIGONI
        'Rif. Codice_Render_DirectX.chm::/StdPolygonFormat.htm
        '-------------------------------------------------------
        'Tappo dall'alto
        'Calcola il numero dei poligoni
        ReDim lPol(0 To -1)
        ' Each polygon is written as its vertex count followed by that many vertex indices, so a
        ' triangle takes 4 ints and a quad takes 5.
        lNumPolFascia = 0 '
        '
        For i = 1 To m_NumParal - 1
            If lNumPolFascia + 3 > lPol.Length - 1 Then
                ReDim Preserve lPol(0 To (lNumPolFascia + 3) * 2)
            End If
            ' Top cap fan: the triangle (0, i+1, i) joins the centre to two neighbouring ring
            ' vertices.
            lPol(lNumPolFascia) = 3
            lPol(lNumPolFascia + 1) = 0
            lPol(lNumPolFascia + 2) = i + 1
            lPol(lNumPolFascia + 3) = i

            'Aggiorna la posizione al prossimo poligono
            lNumPolFascia = lNumPolFascia + 4
        Next i

        ReDim Preserve lPol(0 To lNumPolFascia + 3)
        ' The closing triangle (1, N, 0) wraps from the last ring vertex to the first, in the same
        ' cyclic order as the fan.
        lPol(lNumPolFascia) = 3
        lPol(lNumPolFascia + 1) = 1
        lPol(lNumPolFascia + 2) = m_NumParal
        lPol(lNumPolFascia + 3) = 0
        'Aggiorna la posizione al prossimo poligono
        lNumPolFascia = lNumPolFascia + 4

        'Calcola l'indice dell'ultimo interno del poligono dell'ulta fascia
        lFinPolFascia = CInt(lNumPolFascia / 4) - 1

        '---------------------------------------------------------------------------------------
        'Fondo dal basso
        '
        For i = 1 To m_NumParal - 1
            If lNumPolFascia + 3 > lPol.Length - 1 Then
                ReDim Preserve lPol(0 To (lNumPolFascia + 3) * 2)
            End If
            ' The bottom fan (lIni+i, lIni+i+1, lIni) reverses the top's cyclic order, so it winds
            ' the opposite way. By this point lFinPolFascia = N - 1, the index of the last top
            ' polygon.
            lPol(lNumPolFascia) = 3
            lPol(lNumPolFascia + 1) = lIniVertici + i
            lPol(lNumPolFascia + 2) = lIniVertici + i + 1
            lPol(lNumPolFascia + 3) = lIniVertici

            'Aggiorna la posizione al prossimo poligono
            lNumPolFascia = lNumPolFascia + 4
        Next i

        ReDim Preserve lPol(0 To lNumPolFascia + 3)
        lPol(lNumPolFascia) = 3
        ' This closing triangle wraps the bottom ring from vertex lIni+N back to lIni+1.
        ' Afterwards lFinPolFondo = 2N - 1.
        lPol(lNumPolFascia + 1) = lIniVertici
        lPol(lNumPolFascia + 2) = lIniVertici + m_NumParal
        lPol(lNumPolFascia + 3) = lIniVertici + 1
        'Aggiorna la posizione al prossimo poligono
        lNumPolFascia = lNumPolFascia + 4

        'Calcola l'indice dell'ultimo interno del poligono dell'ulta fascia
        lFinPolFondo = CInt(lNumPolFascia / 4) - 1

        '---------------------------------------------------------------------------------------
        'Definizione dei poligoni della fascia laterale

        For i = 1 To m_NumParal - 1
            If lNumPolFascia + 4 > lPol.Length - 1 Then
                ReDim Preserve lPol(0 To (lNumPolFascia + 4) * 2)
            End If
            ' Side quad (bottom i+1, bottom i, top i, top i+1), where bottom ring vertex i has
            ' index lIniVertici + i.
            lPol(lNumPolFascia) = 4
            lPol(lNumPolFascia + 1) = lIniVertici + i + 1
            lPol(lNumPolFascia + 2) = lIniVertici + i
            lPol(lNumPolFascia + 3) = i
            lPol(lNumPolFascia + 4) = i + 1
            'Aggiorna la posizione al prossimo poligono
            lNumPolFascia = lNumPolFascia + 5
        Next i

        ReDim Preserve lPol(0 To lNumPolFascia + 4)
        lPol(lNumPolFascia) = 4
        ' Closing side quad: lIniVertici - 1 = N is the last top vertex, N + 2 is the first bottom
        ' vertex and N + lIniVertici = 2N + 1 is the last bottom vertex. This is the loop's quad
        ' with i = N wrapped to 1, in the same cyclic order.
        lPol(lNumPolFascia + 1) = lIniVertici - 1
        lPol(lNumPolFascia + 2) = 1
        lPol(lNumPolFascia + 3) = m_NumParal + 2
        lPol(lNumPolFascia + 4) = m_NumParal + lIniVertici
        'Aggiorna la posizione al prossimo poligono
        lNumPolFascia = lNumPolFascia + 5

        ' The polygons are then grouped by index: 0..N-1 for the top cap, N..2N-1 for the bottom
        ' cap, and 2N onward for the N side quads, with -1 as the end argument. For N = 16 that
        ' gives 0..15, 16..31 and 32 onward.
        Me.Add_Poligons(lPol, 0)
        '---------------------------------------------------------------------------------------

        'Add superfici 
        'Definizione delle superfici
        Get_Surface(0, lFinPolFascia)
        Get_Surface(lFinPolFascia + 1, lFinPolFondo)
        Get_Surface(lFinPolFondo + 1, -1)
        '========================================================================================
        l_Vertices = Nothing
        lPol = Nothing
        '========================================================================================
    End Sub

#Region "Serialization methods"
    ''' <summary>
    ''' Appends one schema entry for this type, with the schemas of the five types it builds on
    ''' listed as inner schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DSchemaType))
        Dim mySchema As New N3DSchemaType("N3Dv1.N3DShape.Primitive.Cylinder", "Schemas/N3Dv1.N3DShape.Primitive.Cylinder.v1.0.xsd", Nothing, 1.0F, "")
        mySchema.InnerSchemas = New List(Of N3DSchemaType)
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(mySchema)
    End Sub
    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        ' Written after the base attributes and formatted with the engine's English culture, the
        ' same culture ReadAttributes parses with.
        Attributes.Add(New N3DXMLAttribute("details", Me.m_Details.ToString(modNow3D.g_EngCultureInfo)))
    End Sub
    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
        Dim myRadialDetailsAttribute As String
        myRadialDetailsAttribute = Attributes.Read("details", False)
        ' An absent attribute leaves Details and the mesh unchanged. A present one rebuilds the
        ' mesh before the base attributes are read, and a non-numeric value makes Integer.Parse
        ' throw.
        If Not myRadialDetailsAttribute Is Nothing Then Me.Details = Integer.Parse(myRadialDetailsAttribute, modNow3D.g_EngCultureInfo)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region


End Class
End Namespace
