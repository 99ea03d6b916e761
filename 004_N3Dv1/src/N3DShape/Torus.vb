' Generates a torus mesh whose vertex grid is swept by rotating a small section circle around a
' central axis, then joins neighbouring grid points into quads, including the quads that close
' both seams. Every change to details or radii, and every attribute read, rebuilds the whole mesh
' through BuildTorus, which clears the base mesh, resets shared counters, runs TorusCompute to add
' vertices and set the grid sizes, then TorusPointToPoly to add polygons from those sizes. The two
' steps must run in that order because the polygon indices depend on the counts computed while
' placing vertices. The four parameters are also written to and read from XML attributes.
Imports N3Dv1.N3DException
Imports N3Dv1.N3DVector
Imports N3DXML
Imports N3Dv1.N3DTT
Imports N3Dv1.N3DEssentials
Imports N3Dv1.N3DMapping
Imports N3Dv1.N3DPlane
Imports System.Math

Namespace N3DShape
Namespace Primitive

Public Class Torus
    Inherits Mesh

    ''' <summary>
    ''' Steps around the central axis, clamped to 3..65536 wherever it is set.
    ''' </summary>
    Private m_DetailsH As Integer
    ''' <summary>
    ''' Steps around the section circle, same clamp as m_DetailsH.
    ''' </summary>
    Private m_DetailsV As Integer
    Private m_InnerRadius As Single
    Private m_SectionRadius As Single

    ''' <summary>
    ''' These counters are Shared, so they are reset at the start of every build and read by
    ''' TorusPointToPoly right after TorusCompute in the same build.
    ''' </summary>
    Private Shared m_NumFascia As Integer
    Private Shared m_NumParal As Integer
    Private Shared m_NumParal2 As Integer
    Private Shared m_lAngResPrimitives As Integer

    Private Const cstStartDimension As Integer = 2000

    ''' <summary>
    ''' Default detail for both directions is 100 \ 6 = 16.
    ''' </summary>
    Private Const cstResPrimitives As Integer = 100
    '***Public Methods
    Sub New()

        ' The default torus uses radius 2000 for both parameters and 16 steps each way.
        m_Name = "Torus"
        m_InnerRadius = cstStartDimension
        m_SectionRadius = cstStartDimension
        m_DetailsV = cstResPrimitives \ 6
        ' Assigned through the property so the mesh is built once, after the other three
        ' parameters are already set.
        DetailsH = cstResPrimitives \ 6
    End Sub

    Sub New(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)

        m_Name = "Torus"
        m_InnerRadius = v_InnerRadius
        m_SectionRadius = v_RadiusSection
        m_DetailsV = Clamp(v_DetailsV, 3, 65536)
        ' The property setter clamps this value and triggers the single initial build.
        DetailsH = v_DetailsH
    End Sub

    Public Property DetailsH() As Integer '0-65536
        Get
            Return m_DetailsH
        End Get
        Set(ByVal Value As Integer)
            ' Values below 3 become 3; every assignment rebuilds the mesh immediately.
            m_DetailsH = Clamp(Value, 3, 65536)
            BuildTorus(m_DetailsH, m_DetailsV, m_InnerRadius, m_SectionRadius)
        End Set
    End Property

    Public Property DetailsV() As Integer '0-65536
        Get
            Return m_DetailsV
        End Get
        Set(ByVal Value As Integer)
            m_DetailsV = Clamp(Value, 3, 65536)
            BuildTorus(m_DetailsH, m_DetailsV, m_InnerRadius, m_SectionRadius)
        End Set
    End Property

    Public Property InnerRadius() As Single
        Get
            Return m_InnerRadius
        End Get
        Set(ByVal Value As Single)
            ' The radius is not checked here; TorusCompute rejects values below 1e-9 while
            ' rebuilding.
            m_InnerRadius = Value
            BuildTorus(m_DetailsH, m_DetailsV, m_InnerRadius, m_SectionRadius)
        End Set
    End Property

    Public Property SectionRadius() As Single
        Get
            Return m_SectionRadius
        End Get
        Set(ByVal Value As Single)
            m_SectionRadius = Value
            BuildTorus(m_DetailsH, m_DetailsV, m_InnerRadius, m_SectionRadius)
        End Set
    End Property

    '***Private Methods
    Private Sub BuildTorus(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)
        Dim l_Name As String

        ' MyBase.Clear resets the mesh, so the name is saved and restored around it.
        l_Name = m_Name
        MyBase.Clear()
        m_Name = l_Name

        ' Angle multiplier for the trigonometric calls; the counters are zeroed because they are
        ' incremented during counting.
        m_lAngResPrimitives = 1
        m_NumFascia = 0
        m_NumParal = 0
        m_NumParal2 = 0

        TorusCompute(v_DetailsH, v_DetailsV, v_InnerRadius, v_RadiusSection)
        TorusPointToPoly()
    End Sub

    Private Sub TorusCompute(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)
        Dim Angle_x As Single
        Dim Angle As Single
        Dim Mx As Integer
        Dim r_Temp() As Single
        Dim TX As Single
        Dim TY As Single
        Dim TZ As Single
        Dim TX2 As Single
        Dim FiMin As Single
        Dim FiMax As Single
        Dim deltaFI As Single
        Dim FiMin2 As Single
        Dim FiMax2 As Single
        Dim deltaFI2 As Single

        ' Zero, negative or tiny radii abort the build with an exception before any vertex is
        ' added.
        If v_InnerRadius < 0.000000001F Or v_RadiusSection < 0.000000001F Then Throw New N3DException.Exception(New System.Exception("Parameter Error!"))

        FiMin = 0 '< 1
        FiMax = 36000 - 1
        ' The angle range 0..35999 is split into DetailsH steps: with 16 the step is 2250 and the
        ' angles run 0, 2250, …, 33750.
        deltaFI = 36000.0F / v_DetailsH 'n. punti sul parallelo
        FiMin2 = 0 '< 1
        FiMax2 = 36000 - 1
        deltaFI2 = 36000.0F / v_DetailsV 'n. punti sul meridiano

        ' Counts the points on one circle by running the same loop as the vertex pass, so the
        ' counts match the vertices actually produced; for 16 details this gives 16.
        For Angle_x = FiMin To FiMax Step deltaFI
            m_NumParal = m_NumParal + 1 'paralleli
        Next Angle_x

        For Angle_x = FiMin2 To FiMax2 Step deltaFI2
            m_NumParal2 = m_NumParal2 + 1 'meridiani
        Next Angle_x


        Mx = 0
        ReDim r_Temp(-1)

        For Angle_x = FiMin To FiMax Step deltaFI
            ' The outer loop walks around the axis and the inner loop around the section, so the
            ' vertex at outer step i and inner step a has index m_NumParal2·i + a.
            For Angle = FiMin2 To FiMax2 Step deltaFI2

                '**** Primo Cerchio (raggio)
                'coordinate rispetto al centro
                TX = -(v_RadiusSection / 3) * N3DCos(Angle * m_lAngResPrimitives)
                TZ = (v_RadiusSection / 3) * N3DSin(Angle * m_lAngResPrimitives)

                'aggiusto le coordinate
                'raggio e diametro originario (raggio originario * 2)
                TX2 = TX + (v_InnerRadius / 3) * 2


                '**** Secondo Cerchio (diametro)
                'coordinate rispetto al sistema globale
                TX = -(TX2 * N3DCos(Angle_x * m_lAngResPrimitives))
                ' TX2 is the section point's distance from the axis (section radius / 3 plus
                ' 2·inner radius / 3; 666.7 and 1333.3 for the defaults), rotated here by the
                ' outer angle.
                TY = TX2 * N3DSin(Angle_x * m_lAngResPrimitives)

                'ridimensiono
                If Mx + 2 > r_Temp.Length - 1 Then ReDim Preserve r_Temp(((Mx + 2) * 2))

                'scrivo i punti
                r_Temp(Mx) = TX
                ' Each vertex is stored as three singles: the rotated X, then the section's sine
                ' term, then the rotated Y.
                r_Temp(Mx + 1) = TZ
                r_Temp(Mx + 2) = TY

                ' The growth check above doubles the array when the next triple would not fit, so
                ' appends stay amortized.
                Mx = Mx + 3
            Next
        Next

        ' Trims the doubled buffer to exactly the 3·count values written.
        ReDim Preserve r_Temp(Mx - 1)

        Me.Add_Vertices(r_Temp)

        ReDim r_Temp(-1)
    End Sub

    Private Sub TorusPointToPoly()
        Dim i As Integer
        Dim Mx As Integer
        Dim a As Integer
        Dim r_Temp() As Integer

        'costruisco i poligoni
        Mx = 0
        ReDim r_Temp(-1)

        ' Quads between ring i−1 and ring i; each polygon is stored as a vertex count of 4
        ' followed by four vertex indices, five integers in all.
        For i = 1 To m_NumParal - 1
            For a = 1 To m_NumParal2 - 1

                If Mx + 4 > r_Temp.Length - 1 Then ReDim Preserve r_Temp(((Mx + 4) * 2))
                r_Temp(Mx) = 4
                r_Temp(Mx + 1) = m_NumParal2 * i + a - 1
                r_Temp(Mx + 2) = m_NumParal2 * (i - 1) + a - 1
                r_Temp(Mx + 3) = m_NumParal2 * (i - 1) + a
                r_Temp(Mx + 4) = m_NumParal2 * i + a
                Mx = Mx + 4 + 1
            Next

            ' Closes the section seam by joining the last point of each ring pair back to its
            ' first point.
            If Mx + 4 > r_Temp.Length - 1 Then ReDim Preserve r_Temp(((Mx + 4) * 2))
            r_Temp(Mx) = 4
            r_Temp(Mx + 1) = m_NumParal2 * (i - 1)
            r_Temp(Mx + 2) = m_NumParal2 * (i)
            r_Temp(Mx + 3) = m_NumParal2 * (i) + m_NumParal2 - 1
            r_Temp(Mx + 4) = m_NumParal2 * (i - 1) + m_NumParal2 - 1
            Mx = Mx + 4 + 1
        Next

        ' Closes the axial seam by joining the last ring back to ring 0, column by column.
        For a = 1 To m_NumParal2 - 1
            If Mx + 4 > r_Temp.Length - 1 Then ReDim Preserve r_Temp(((Mx + 4) * 2))
            r_Temp(Mx) = 4
            r_Temp(Mx + 1) = m_NumParal2 * (m_NumParal - 1) + a
            r_Temp(Mx + 2) = m_NumParal2 * 0 + a
            r_Temp(Mx + 3) = m_NumParal2 * 0 + a - 1
            r_Temp(Mx + 4) = m_NumParal2 * (m_NumParal - 1) + a - 1
            Mx = Mx + 4 + 1
        Next

        ' The last quad joins the last ring to ring 0 at the seam column; the four groups total
        ' m_NumParal·m_NumParal2 quads, 256 for 16×16, and this ReDim sizes the array to end
        ' exactly at that last quad.
        ReDim Preserve r_Temp(Mx + 4)
        r_Temp(Mx) = 4
        r_Temp(Mx + 1) = m_NumParal2 - 1
        r_Temp(Mx + 2) = m_NumParal2 * (m_NumParal - 1) + m_NumParal2 - 1
        r_Temp(Mx + 3) = m_NumParal2 * (m_NumParal - 1)
        r_Temp(Mx + 4) = 0
        Mx = Mx + 4 + 1

        ' Adds all quads in one call after the vertices from TorusCompute are in place.
        Me.Add_Poligons(r_Temp, 0)

        Me.Get_Surface(0, -1)

        ReDim r_Temp(-1)
    End Sub

    ''' <summary>
    ''' Registers a single v1.0 schema for the torus together with its element, node, connection and
    ''' shape inner schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DSchemaType))
        Dim Schema As N3DSchemaType

        Schema = New N3DSchemaType("N3Dv1.N3DShape.Primitive.Torus", "Schemas/N3Dv1.N3DShape.Primitive.Torus.v1.0.xsd", Nothing, 1.0F, "")
        Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(Schema)
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)

        ' Values are written with g_EngCultureInfo so ReadAttributes can parse them back with the
        ' same culture whatever the machine locale.
        Attributes.Add(New N3DXMLAttribute("detailsh", m_DetailsH.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("detailsv", m_DetailsV.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("innerradius", m_InnerRadius.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("sectionradius", m_SectionRadius.ToString(g_EngCultureInfo)))
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
        Dim AttributeValue As String

        ' Missing attributes keep their current values; detail values read here are clamped like
        ' the property setters.
        AttributeValue = Attributes.Read("detailsh", False)
        If AttributeValue IsNot Nothing Then m_DetailsH = Clamp(Integer.Parse(AttributeValue, g_EngCultureInfo), 3, 65536)
        AttributeValue = Attributes.Read("detailsv", False)
        If AttributeValue IsNot Nothing Then m_DetailsV = Clamp(Integer.Parse(AttributeValue, g_EngCultureInfo), 3, 65536)
        AttributeValue = Attributes.Read("innerradius", False)
        If AttributeValue IsNot Nothing Then m_InnerRadius = Single.Parse(AttributeValue, g_EngCultureInfo)
        AttributeValue = Attributes.Read("sectionradius", False)
        If AttributeValue IsNot Nothing Then m_SectionRadius = Single.Parse(AttributeValue, g_EngCultureInfo)
        ' Rebuilds once after all four values are read, instead of once per setter; the base class
        ' then reads its own attributes.
        BuildTorus(m_DetailsH, m_DetailsV, m_InnerRadius, m_SectionRadius)

        MyBase.ReadAttributes(Attributes)
    End Sub
End Class


End Namespace
End Namespace
