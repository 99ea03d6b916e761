' Builds a sphere of radius 2000 as a polygon mesh. SphereCompute lays out a vertex at the +Y
' pole, then rings of Details points each running down to the -Y pole, and finally a vertex at
' that pole. SpherePointToPoly then joins them with a triangle fan at each pole and quads between
' neighbouring rings. The two steps pass the ring count through the Shared field m_NumFascia,
' which BuildSphere resets first, so they must run in that order. Setting Details clamps it and
' rebuilds everything, and Details is also the attribute written to and read from XML.
Option Explicit On
Option Strict On

Imports N3DXML

Namespace N3DShape.Primitive
    Public Class Sphere
        Inherits Mesh


        Private m_Details As Int32

        ''' <summary>
        ''' Shared by every Sphere instance: SphereCompute counts rings into m_NumFascia and
        ''' SpherePointToPoly reads it back, so its value only holds between those two calls within
        ''' one build.
        ''' </summary>
        Private Shared m_NumFascia As Int32
        Private Shared m_NumParal As Int32
        Private Shared m_lAngResPrimitives As Int32

        Private Const cstStartDimension As Int32 = 2000, cstResPrimitives As Int32 = 100

        Public Sub New()
            MyBase.New()

            m_Name = "Sphere"
            Details = 16

        End Sub

        Public Sub New(ByVal v_Details As Int32)
            MyBase.New()

            m_Name = "Sphere"
            Details = v_Details

        End Sub

        Public Property Details() As Int32

            Get

                Return m_Details

            End Get

            Set(ByVal value As Int32)

                ' Detail is kept within 4..65536, and every set rebuilds the whole mesh. At 3 the
                ' angular step passes 90 degrees, so no band would fit between the poles.
                m_Details = Clamp(value, 4, 65536)

                BuildSphere(m_Details)

            End Set

        End Property

        Private Sub BuildSphere(ByVal v_Details As Int32)

            Dim strName As String

            ' The name is saved around Clear so the rebuilt mesh keeps it.
            strName = m_Name
            MyBase.Clear()
            m_Name = strName

            ' Angles use a scale of 36000 per full turn (a ring stops at 35999, and 9000 is a
            ' quarter turn); a factor of 1 hands them to N3DSin and N3DCos unchanged.
            m_lAngResPrimitives = 1

            m_NumFascia = 0
            m_NumParal = 0

            SphereCompute(v_Details)
            SpherePointToPoly(v_Details)

        End Sub

        Private Sub SphereCompute(ByVal v_Details As Int32)

            Dim i, xa As Single
            Dim xt, raggio, xb, xc, ya, za As Single
            Dim NumVertices As Int32
            Dim PassoLevel As Single
            Dim Level As Single
            Dim Loop3 As Single
            Dim faccia_start, faccia_end As Int32
            Dim VectorVertices() As Single

            faccia_end = (36000 - 1)

            ' Level is the angular step; with Details = 16 it is 2250, so each ring gets points at
            ' 0, 2250, ... 33750, which is 16 points.
            Level = (36000.0F / v_Details)
            xa = ((3 * 36000) \ 4) + Level
            xb = 36000
            PassoLevel = Level
            NumVertices = 0

            ' Vertices are stored flat as X, Y, Z triples, and index 0 is the +Y pole.
            ReDim Preserve VectorVertices(NumVertices + 2)

            VectorVertices(NumVertices) = 0
            VectorVertices(NumVertices + 1) = cstStartDimension
            VectorVertices(NumVertices + 2) = 0

            NumVertices = NumVertices + 3

            'calcolo della parte della sfera SUD
            For Level = xa To xb Step PassoLevel
                ' For Details = 16, Level takes the values 29250, 31500, 33750 and 36000, giving
                ' four bands from near the +Y pole to the equator; along them the ring radius xt =
                ' 2000·cos(Level) grows from about 765 to 2000, while Y = -2000·sin(Level) falls
                ' from about 1848 to 0.
                m_NumFascia += 1
                For Loop3 = 0 To faccia_end Step PassoLevel

                    xt = cstStartDimension * N3DCos(CType(Level * m_lAngResPrimitives, Int32))
                    ' When the next triple would not fit, the array grows to about twice the
                    ' needed size, so most vertices are added without reallocating.
                    If NumVertices + 2 > VectorVertices.Length - 1 Then
                        ReDim Preserve VectorVertices((NumVertices + 2) * 2)
                    End If
                    VectorVertices(NumVertices) = -xt * N3DSin(CType(Loop3 * m_lAngResPrimitives, Int32))
                    VectorVertices(NumVertices + 1) = -cstStartDimension * N3DSin(CType(Level * m_lAngResPrimitives, Int32))
                    VectorVertices(NumVertices + 2) = xt * N3DCos(CType(Loop3 * m_lAngResPrimitives, Int32))
                    NumVertices += 3
                Next Loop3
            Next Level

            ' This loop covers the other hemisphere, from one step below the equator to one step
            ' short of the -Y pole; with Details = 16 it uses 2250, 4500 and 6750, which makes
            ' seven bands in all.
            xa = PassoLevel
            xb = (9000 - PassoLevel)

            For Level = xa To xb Step PassoLevel
                m_NumFascia += 1
                For Loop3 = 0 To faccia_end Step PassoLevel

                    xt = cstStartDimension * N3DCos(CType(Level * m_lAngResPrimitives, Int32))
                    If NumVertices + 2 > VectorVertices.Length - 1 Then
                        ReDim Preserve VectorVertices((NumVertices + 2) * 2)
                    End If
                    VectorVertices(NumVertices) = -xt * N3DSin(CType(Loop3 * m_lAngResPrimitives, Int32))
                    VectorVertices(NumVertices + 1) = -cstStartDimension * N3DSin(CType(Level * m_lAngResPrimitives, Int32))
                    VectorVertices(NumVertices + 2) = xt * N3DCos(CType(Loop3 * m_lAngResPrimitives, Int32))
                    NumVertices += 3
                Next Loop3
            Next Level

            ' Trimming to exactly NumVertices + 3 slots before appending the -Y pole leaves no
            ' unused zero triples for Add_Vertices; for Details = 16 the mesh ends with 114
            ' vertices (1 + 7 × 16 + 1).
            ReDim Preserve VectorVertices(NumVertices + 2)
            VectorVertices(NumVertices) = 0
            VectorVertices(NumVertices + 1) = -cstStartDimension
            VectorVertices(NumVertices + 2) = 0

            NumVertices += 3
            Add_Vertices(VectorVertices)

            VectorVertices = Nothing

        End Sub

        Private Sub SpherePointToPoly(ByVal v_Details As Int32)

            Dim Loop4, Loop5, k, k1, Curr_Vertice, NumVertices As Int32
            Dim Poligoni() As Int32
            Dim AddPunti As Int32
            Dim NumFasce, Punto_Nord, Punto_Sud As Int32

            ' Polygons are a flat stream of a corner count followed by that many vertex indices.
            ' Ring k (counting from 0) holds vertices k·Details + 1 through k·Details + Details,
            ' which assumes every ring has exactly Details points.
            AddPunti = 0
            k = 0
            ReDim Poligoni(-1)

            ' The fan around pole vertex 0 (k is still 0); for Details = 16 it writes (0, 2, 1)
            ' through (0, 16, 15).
            For Loop4 = 1 To (v_Details - 1)
                If AddPunti + 3 > Poligoni.Length - 1 Then
                    ReDim Preserve Poligoni(((AddPunti + 3) * 2))
                End If
                Poligoni(AddPunti) = 3
                Poligoni(AddPunti + 1) = k
                Poligoni(AddPunti + 2) = Loop4 + 1
                Poligoni(AddPunti + 3) = Loop4
                AddPunti += 4
            Next Loop4

            ' After the loop Loop4 equals Details, so this closing triangle, (0, 1, 16) for
            ' Details = 16, joins the last point of the first ring back to its first; the ReDim
            ' also trims the buffer to fit.
            ReDim Preserve Poligoni(AddPunti + 3)
            Poligoni(AddPunti) = 3
            Poligoni(AddPunti + 1) = 0
            Poligoni(AddPunti + 2) = 1
            Poligoni(AddPunti + 3) = Loop4
            AddPunti += 4

            ' CREO LA PARTE CENTRALE DELLO SFERO
            For k = 1 To (m_NumFascia - 1)
                ' Each quad links ring k - 1 to ring k; for Details = 16 and k = 1 the first is
                ' (17, 1, 2, 18).
                For Loop4 = 1 To (v_Details - 1)
                    If AddPunti + 4 > Poligoni.Length - 1 Then
                        ReDim Preserve Poligoni(((AddPunti + 4) * 2))
                    End If
                    Poligoni(AddPunti) = 4
                    Poligoni(AddPunti + 1) = (v_Details * k) + Loop4
                    Poligoni(AddPunti + 2) = (v_Details * (k - 1)) + Loop4
                    Poligoni(AddPunti + 3) = (v_Details * (k - 1)) + 1 + Loop4
                    Poligoni(AddPunti + 4) = (v_Details * k) + 1 + Loop4
                    AddPunti += 5
                Next Loop4

                If AddPunti + 4 > Poligoni.Length - 1 Then
                    ReDim Preserve Poligoni(((AddPunti + 4) * 2))
                End If
                ' The seam quad wraps back to each ring's first point, for example (32, 16, 1, 17)
                ' when k = 1 and Details = 16.
                Poligoni(AddPunti) = 4
                Poligoni(AddPunti + 1) = (v_Details * k) + Loop4
                Poligoni(AddPunti + 2) = (v_Details * (k - 1)) + Loop4
                Poligoni(AddPunti + 3) = (v_Details * (k - 1)) + 1
                Poligoni(AddPunti + 4) = (v_Details * k) + 1
                AddPunti += 5

            Next k

            '  CREO LA PUNTA NORD 
            NumFasce = m_NumFascia
            ' The last vertex index is the -Y pole that SphereCompute added last; for Details = 16
            ' it is 113, and the fan runs over the last ring, vertices 97 to 112.
            NumVertices = VerticesCount - 1
            For Loop4 = 1 To (v_Details - 1)
                If AddPunti + 3 > Poligoni.Length - 1 Then
                    ReDim Preserve Poligoni(((AddPunti + 3) * 2))
                End If
                Poligoni(AddPunti) = 3
                Poligoni(AddPunti + 1) = (v_Details * (NumFasce - 1)) + Loop4
                Poligoni(AddPunti + 2) = (v_Details * (NumFasce - 1)) + 1 + Loop4
                Poligoni(AddPunti + 3) = NumVertices
                AddPunti += 4
            Next Loop4

            ' Closing triangle of the -Y fan, (112, 97, 113) for Details = 16.
            ReDim Preserve Poligoni(AddPunti + 3)
            Poligoni(AddPunti) = 3
            Poligoni(AddPunti + 1) = (v_Details * (NumFasce - 1)) + Loop4
            Poligoni(AddPunti + 2) = (v_Details * (NumFasce - 1)) + 1
            Poligoni(AddPunti + 3) = NumVertices
            AddPunti += 4

            Add_Poligons(Poligoni, 0)
            Get_Surface(0, -1)

            Poligoni = Nothing

        End Sub

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DSchemaType))

            Dim xsd As N3DSchemaType

            xsd = New N3DSchemaType("N3Dv1.N3DShape.Primitive.Sphere", "Schemas/N3Dv1.N3DShape.Primitive.Sphere.v1.0.xsd", Nothing, 1, "")
            xsd.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
            xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
            xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1, ""))

            Schemas.Add(xsd)

        End Sub

        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)

            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New N3DXMLAttribute("details", m_Details.ToString(modNow3D.g_EngCultureInfo)))

        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)

            Dim strValue As String

            ' details is optional: when it is absent the current detail is kept, and when it is
            ' present the setter clamps it and rebuilds the mesh before the base attributes are
            ' read.
            strValue = Attributes.Read("details", False)
            If (strValue IsNot Nothing) Then
                Details = Int32.Parse(strValue, modNow3D.g_EngCultureInfo)
            End If

            MyBase.ReadAttributes(Attributes)

        End Sub

    End Class
End Namespace
