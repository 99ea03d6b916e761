' Builds a flat disc mesh of radius 2000 in the y = 0 plane, rebuilt every time Details is
' assigned. BuildDisc writes a centre vertex at the origin followed by N ring vertices and passes
' them to Add_Vertices. It then writes a fan of N count-prefixed triangles to Add_Poligons and
' covers them all with a single Get_Surface call. The XML methods add and restore only the details
' attribute alongside the base class's attributes.
Imports N3Dv1.N3DXML

Namespace N3DShape.Primitive
Public Class Disc
    Inherits Mesh

    ''' <summary>
    ''' Segment count as stored after Clamp, serialized as "details".
    ''' </summary>
    Private m_Details As Integer

    Private Const cstStartDimension As Integer = 2000
    'Risoluzione migliore = valori di multipli interi ma inferiori a 100
    Private Const cstResPrimitives As Integer = 100

    ''' <summary>
    ''' These are shared across all Disc instances and reset by each BuildDisc call. m_NumParal
    ''' becomes the ring vertex count N.
    ''' </summary>
    Private Shared m_NumFascia, m_NumParal As Integer
    Private Shared m_lAngResPrimitives As Integer

    Public Sub New()
        ' The name is set first because BuildDisc saves m_Name, calls Clear and restores it.
        m_Name = "Disc"
        'Non lo dovrebbe fare il costruttore di default!!!
        Me.Details = 16
    End Sub
    Public Sub New(ByVal v_Details As Integer)
        m_Name = "Disc"
        'Lo chiamiamo esplicitamente perchè così facendo espandiamo il Vertex_Buffer
        Me.Details = v_Details
    End Sub

    ''' <summary>
    ''' Assigning stores the value returned by Clamp with bounds 3 and 65536 and rebuilds the disc
    ''' immediately.
    ''' </summary>
    Public Property Details() As Integer
        Get
            Return (m_Details)
        End Get
        Set(ByVal value As Integer)
            m_Details = Clamp(value, 3, 65536)
            BuildDisc(m_Details)
        End Set
    End Property

#Region "Serialization methods"
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim mySchema As New N3DSchemaType("N3Dv1.N3DShape.Primitive.Disc", "Schemas/N3Dv1.N3DShape.Primitive.Disc.v1.0.xsd", Nothing, 1.0F, "")
        mySchema.InnerSchemas = New List(Of N3DSchemaType)
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        mySchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(mySchema)
    End Sub
    ''' <summary>
    ''' The base attributes are written first, then details in the engine's English culture so it
    ''' parses back the same way.
    ''' </summary>
    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        Attributes.Add(New N3DXMLAttribute("details", m_Details.ToString(modNow3D.g_EngCultureInfo)))
    End Sub
    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Dim myRadialDetailsAttribute As String
        myRadialDetailsAttribute = Attributes.Read("details", False)
        ' A missing attribute keeps the current mesh. A present one rebuilds it before the base
        ' attributes are read.
        If Not myRadialDetailsAttribute Is Nothing Then Me.Details = Integer.Parse(myRadialDetailsAttribute, modNow3D.g_EngCultureInfo)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

    Private Sub BuildDisc(ByVal v_Details As Integer)
        Dim lFinVertici, lNumVertici As Integer
        Dim lFinPolFascia, lNumPolFascia As Integer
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
        ' The angle argument runs from 0 to 35999 in steps of 36000 / Details, so Details 16 gives
        ' a step of 2250 and N = 16. Counting with the same loop as the ring keeps N equal to the
        ' emitted ring vertices.
        Dim lNumStepVertici As Single = 36000 / v_Details

        For i = 0 To lFinVertici Step lNumStepVertici
            'Calcola il numero di paralleli
            m_NumParal = m_NumParal + 1
        Next i

        'Spina.
        lNumVertici = 0
        ReDim Preserve l_Vertices(0 To lNumVertici + 2)
        ' Vertex 0 is the centre at the origin, and ring vertices 1..N follow, giving N + 1
        ' vertices (17 for Details 16).
        l_Vertices(lNumVertici) = 0
        l_Vertices(lNumVertici + 1) = 0
        l_Vertices(lNumVertici + 2) = 0
        lNumVertici = lNumVertici + 3

        For i = 0 To lFinVertici Step lNumStepVertici
            ' The array doubles when the next triple would not fit, and it is trimmed to exact
            ' size after the loop.
            If lNumVertici + 2 > l_Vertices.Length - 1 Then ReDim Preserve l_Vertices(0 To (lNumVertici + 2) * 2)
            ' The ring lies in y = 0, with x = -2000·sin and z = 2000·cos of the angle, the same
            ' layout as the cylinder's rings.
            l_Vertices(lNumVertici) = -cstStartDimension * N3DSin(i * m_lAngResPrimitives)
            l_Vertices(lNumVertici + 1) = 0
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
        lNumPolFascia = 0 '
        ' Here lFinPolFascia is only the loop bound N - 1, not a polygon end index.
        lFinPolFascia = m_NumParal - 1
        '
        For i = 1 To lFinPolFascia
            If lNumPolFascia + 3 > lPol.Length - 1 Then
                ReDim Preserve lPol(0 To (lNumPolFascia + 3) * 2)
            End If
            ' Fan triangle (0, i+1, i): the count 3, then the centre and two neighbouring ring
            ' vertices, taking 4 ints per triangle.
            lPol(lNumPolFascia) = 3
            lPol(lNumPolFascia + 1) = 0
            lPol(lNumPolFascia + 2) = i + 1
            lPol(lNumPolFascia + 3) = i

            'Aggiorna la posizione al prossimo poligono
            lNumPolFascia = lNumPolFascia + 4
        Next i

        ReDim Preserve lPol(0 To lNumPolFascia + 3)
        lPol(lNumPolFascia) = 3
        ' The closing triangle (1, N, 0) joins the last ring vertex back to the first. For N = 16,
        ' lPol ends with 64 ints.
        lPol(lNumPolFascia + 1) = 1
        lPol(lNumPolFascia + 2) = m_NumParal
        lPol(lNumPolFascia + 3) = 0
        'Aggiorna la posizione al prossimo poligono
        lNumPolFascia = lNumPolFascia + 4

        ' All N triangles go in as one list, and the Get_Surface call that follows starts at
        ' polygon 0 with -1 as its end argument, covering them as a single group.
        Me.Add_Poligons(lPol, 0)
        '---------------------------------------------------------------------------------------

        'Add superfici 
        'Definizione delle superfici
        Get_Surface(0, -1)
        '========================================================================================
        l_Vertices = Nothing
        lPol = Nothing
        '========================================================================================
    End Sub
End Class
End Namespace
