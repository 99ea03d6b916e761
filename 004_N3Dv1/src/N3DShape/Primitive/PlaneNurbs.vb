' Generates a plane-like patch from a 4-by-4 grid of points spread evenly over a 4000-unit square
' in X and Z, with each point's Y height drawn from the Rnd sequence between -2000 and 2000. The
' seed fixes that sequence, so the same seed always reproduces the same surface. Changing Seed
' clears the shape and rebuilds the grid. The seed is also the one attribute this class adds to
' the XML form, and it is written and parsed with the same culture so it round-trips.
Option Explicit On
Option Strict On

Imports N3DXML

Namespace N3DShape.Primitive
Public Class PlaneNurbs
    Inherits Nurbs

    Private Shared m_NumFascia As Int32
    Private Shared m_NumParal As Int32
    Private Shared m_lAngResPrimitives As Int32

    Private m_Seed As Int32

    Private Const cstStartDimension As Int32 = 2000, cstResPrimitives As Int32 = 100

    Public Sub New()

        MyBase.New()

        m_Name = "PlaneNurbs"

        ' Both constructors start from the same fixed seed, so two planes built without setting
        ' Seed get identical heights.
        m_Seed = &HA5B0A88E
        BuildPlaneNurbs()

    End Sub

    Public Sub New(ByVal v_Details As Int32)

        MyBase.New(v_Details)
        m_Name = "PlaneNurbs"
        m_Seed = &HA5B0A88E

        BuildPlaneNurbs()

    End Sub

    Public Property Seed() As Int32

        Get
            Return m_Seed
        End Get

        Set(value As Int32)

            ' Clear runs before the new seed is stored and the grid rebuilt, so the rebuild starts
            ' from an empty shape.
            Clear()
            GC.Collect()

            m_Seed = value

            BuildPlaneNurbs()

        End Set

    End Property

    Private Sub BuildPlaneNurbs()

        Dim NewShape(3, 3) As Point3D
        Dim i, NumVertexInCurva, j As Int32
        Dim r, a1, a As Single
        Dim m_SpaziaturaLati As Single

        Dim currentVertex As Int32 = 0

        ' a1 is the full side of the square (4000) and r is half of it; with a spacing of a1/3 the
        ' four columns and rows land at about -2000, -667, 667 and 2000 after conversion to whole
        ' units.
        a1 = cstStartDimension * 2

        ' A negative argument to Rnd restarts the sequence from that value, so a given negative
        ' seed always yields the same heights; zero or a positive value is applied through
        ' Randomize after restarting the sequence, so it yields the same heights as well.
        If m_Seed < 0 Then
            Rnd(m_Seed)
        Else
            Rnd(-1)
            Randomize(m_Seed)
        End If

        NumVertexInCurva = CType(Math.Sqrt(16), Int32)
        m_SpaziaturaLati = a1 / 3
        r = a1 / 2

        For i = 0 To 3

            For j = 0 To 3

                NewShape(i, j).X = CType((i * m_SpaziaturaLati) - r, Int64)
                ' Rnd returns a value in [0, 1), so each height lies in [-2000, 2000); heights are
                ' drawn in i-then-j order, and that order is part of what a seed reproduces.
                NewShape(i, j).Y = Rnd() * (2000 * 2) - 2000
                NewShape(i, j).Z = CType((j * m_SpaziaturaLati) - r, Int64)

            Next j

        Next i


        ' The sixteen points are passed i-major, so each consecutive run of four is one
        ' NewShape(i, 0..3) row.
        AddShape( _
            NewShape(0, 0), _
            NewShape(0, 1), _
            NewShape(0, 2), _
            NewShape(0, 3), _
            NewShape(1, 0), _
            NewShape(1, 1), _
            NewShape(1, 2), _
            NewShape(1, 3), _
            NewShape(2, 0), _
            NewShape(2, 1), _
            NewShape(2, 2), _
            NewShape(2, 3), _
            NewShape(3, 0), _
            NewShape(3, 1), _
            NewShape(3, 2), _
            NewShape(3, 3))
        RefreshMesh()

    End Sub

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DSchemaType))

        Dim xsd As N3DSchemaType

        xsd = New N3DSchemaType("N3Dv1.N3DShape.Primitive.PlaneNurbs", "Schemas/N3Dv1.N3DShape.Primitive.PlaneNurbs.v1.0.xsd", Nothing, 1, "")
        xsd.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1, ""))
        xsd.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.Nurbs", "Schemas/N3Dv1.N3DShape.Nurbs.v1.0.xsd", Nothing, 1, ""))

        Schemas.Add(xsd)

    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)

        MyBase.WriteAttributes(Attributes)

        Attributes.Add(New N3DXMLAttribute("seed", m_Seed.ToString(modNow3D.g_EngCultureInfo)))

    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)

        ' Assigning through the Seed property rebuilds the surface before the base attributes are
        ' read; Int32.Parse throws if the value is missing or not a whole number.
        Seed = Int32.Parse(Attributes.Read("seed", True), modNow3D.g_EngCultureInfo)

        MyBase.ReadAttributes(Attributes)

    End Sub

End Class
End namespace
