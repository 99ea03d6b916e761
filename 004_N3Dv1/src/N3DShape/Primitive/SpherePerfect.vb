' Represents a sphere of radius 2000 in two forms. The first is three great circles in the XZ, YZ
' and XY planes, stored as paths. The second is a Sphere mesh of the same detail, assigned to both
' ShapeScanLine and ShapeHitTest. Ray intersection is solved analytically from the instance's
' transformed position and its precalculated radius values. Initialize clamps the detail and
' builds both forms, and Clear and the Dettaglio setter both go through it, so every change
' rebuilds both.
Option Explicit On
Option Strict On

Imports N3DXML

Namespace N3DShape.Primitive
Public Class SpherePerfect
    Inherits Path

    Private m_Dettaglio As Int32
    Private m_lAngResPrimitives As Int32

    Private Const cstStartDimension As Int32 = 2000, cstResPrimitives As Int32 = 100

    Public Sub New()

        modNow3D.Initialize()

        m_lAngResPrimitives = 1
        m_Dettaglio = 32

        Initialize()

    End Sub

    Public Sub New(ByVal iDettaglio As Int32)

        modNow3D.Initialize()

        m_lAngResPrimitives = 1
        m_Dettaglio = iDettaglio

        Initialize()

    End Sub

    Private Sub Initialize()

        Try

            ' The constructors store the raw value first, so the detail is clamped here as well;
            ' 16..256 sits inside Sphere's own 4..65536 range, so the mesh gets the same detail.
            m_Dettaglio = Clamp(m_Dettaglio, 16, 256)

            SpherePerfectCompute()

            ShapeScanLine = New Sphere(m_Dettaglio)
            ShapeHitTest = ShapeScanLine

        Catch ex As Exception

            ' Any failure is rethrown wrapped in the library's own exception type, with the
            ' original passed in.
            Throw New N3Dv1.N3DException.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try
            MyBase.Clear()
            ' Clearing the base path data and then calling Initialize rebuilds the circles and the
            ' mesh at the current detail, so Clear leaves a complete sphere rather than an empty
            ' one.
            Initialize()
        Catch ex As Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try

    End Sub

    Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As N3Dv1.N3DInstance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint

        Dim xa, xb, xc As Double, itsx, itsy, itsz As Single, distance1, distance2 As Single

        Dim rit As New IntersectionPoint

        ' The cast relies on PrecalcShape being the object made by Get_ShapePrecalcInstance.
        Dim preCalcShape As N3DShape.N3DPrecalc.SpherePerfect = CType(objInstance.PrecalcShape, N3Dv1.N3DShape.N3DPrecalc.SpherePerfect)

        Dim InvRadius As Single = preCalcShape.InvRadius
        Dim RadiusSQR As Single = preCalcShape.RadiusSQR

        Dim instancePoint As Point3D = objInstance.TransformedPosition

        Dim Ox As Single = instancePoint.X - v_RTRay.O.X
        Dim Oy As Single = instancePoint.Y - v_RTRay.O.Y
        Dim Oz As Single = instancePoint.Z - v_RTRay.O.Z

        ' With O the vector from the ray origin to the centre, xa and xb are b and c in t² + b·t +
        ' c = 0; the leading coefficient is taken as 1, so distances are true lengths only when D
        ' is a unit vector.
        xa = -2 * ((Ox * v_RTRay.D.X) + (Oy * v_RTRay.D.Y) + (Oz * v_RTRay.D.Z))
        xb = (Ox * Ox) + (Oy * Oy) + (Oz * Oz) - RadiusSQR

        xc = (xa * xa) - (4 * xb)

        ' A zero discriminant (a grazing ray) counts as a miss. Example: centre (0, 0, 10), origin
        ' at 0, D = (0, 0, 1) and radius 2 give xa = -20, xb = 96 and xc = 16, so distance1 = 8
        ' and distance2 = 12.
        If xc > 0 Then

            xc = Math.Sqrt(xc)
            distance1 = CType(-xa - xc, Single) * 0.5F
            distance2 = CType(-xa + xc, Single) * 0.5F

            ' Roots of opposite sign, or a zero root, mean the origin is inside or on the sphere,
            ' so there is one forward hit; a screen ray starting there reports a miss.
            If Math.Sign(distance1) <> Math.Sign(distance2) Then
                rit.IntersectionCount = 1
                If v_RTRay.Type = Ray.RayType.Screen Then
                    rit.Distance = 1.0E+14F
                    rit.IntersectionCount = 0
                    Return rit
                End If
            Else
                rit.IntersectionCount = 2
            End If

            ' distance2 is the larger root here, so falling back to it picks the exit point when
            ' the entry lies behind the origin; if both roots are negative, the sphere is behind
            ' the ray and the result is a miss.
            If distance1 < 0 Then
                distance1 = distance2
            End If

            If distance1 > 0 And distance2 > 0 Then

                itsx = v_RTRay.O.X + (distance1 * v_RTRay.D.X)
                itsy = v_RTRay.O.Y + (distance1 * v_RTRay.D.Y)
                itsz = v_RTRay.O.Z + (distance1 * v_RTRay.D.Z)

                rit.P.X = itsx
                rit.P.Y = itsy
                rit.P.Z = itsz
                rit.Distance = distance1

                ' The normal is the centre-to-hit vector, negated and scaled by InvRadius, so it
                ' points toward the centre; in the example above it is (0, 0, 1).
                rit.N.X = -(itsx - instancePoint.X) * InvRadius
                rit.N.Y = -(itsy - instancePoint.Y) * InvRadius
                rit.N.Z = -(itsz - instancePoint.Z) * InvRadius

            Else
                rit.Distance = 1.0E+14F
                rit.IntersectionCount = 0
            End If
        Else
            rit.Distance = 1.0E+14F
            rit.IntersectionCount = 0
        End If

        Return rit

    End Function

    Public Property Dettaglio() As Int32

        Get
            Return m_Dettaglio
        End Get

        Set(value As Int32)
            m_Dettaglio = Clamp(value, 16, 256)
            Clear()
        End Set

    End Property

    Private Sub SpherePerfectCompute()

        Dim LoopX, index_riga As Int32, RawArray As Int32(), sPasso As Single
        Dim AngRes, x, Loop1, xt, xta, xc As Single
        Dim NumVertici_Riga As Int32

        ' AngRes is the step on the 36000-per-turn scale; at the default detail of 32 it is 1125,
        ' giving 32 points per circle.
        AngRes = CType(36000 / m_Dettaglio, Single)

        xc = 35999

        xt = cstStartDimension

        ' This counting loop takes the same Single steps as the filling loops, so RawArray gets
        ' exactly one slot per point even when 36000 is not a multiple of the detail.
        index_riga = -1
        For sPasso = 0 To xc Step AngRes
            index_riga += 1
        Next sPasso

        ' NumVertici_Riga is not reset between circles, so each path's array holds running vertex
        ' indices: 0..31, 32..63 and 64..95 at detail 32.
        NumVertici_Riga = -1
        LoopX = -1
        ReDim RawArray(index_riga)

        sPasso = 0
        xta = -(400 / 7200) * 18000

        For Loop1 = 0 To xc Step AngRes

            ' The first circle lies in the XZ plane, the second in YZ and the third in XY, all
            ' with radius xt = 2000.
            Add_PathVertex( _
                -(xt * N3DSin(CType(Loop1 * m_lAngResPrimitives, Int32))), _
                0, _
                (xt * N3DCos(CType(Loop1 * m_lAngResPrimitives, Int32))))

            NumVertici_Riga += 1
            LoopX += 1
            RawArray(LoopX) = NumVertici_Riga

        Next Loop1

        Add_Path(0, RawArray)


        LoopX = -1
        ReDim RawArray(index_riga)

        sPasso = 0

        For Loop1 = 0 To xc Step AngRes

            Add_PathVertex( _
                0, _
                -(xt * N3DSin(CType(Loop1 * m_lAngResPrimitives, Int32))), _
                (xt * N3DCos(CType(Loop1 * m_lAngResPrimitives, Int32))))
            NumVertici_Riga += 1
            LoopX += 1
            RawArray(LoopX) = NumVertici_Riga

        Next Loop1

        Add_Path(0, RawArray)

        LoopX = -1
        ReDim RawArray(index_riga)

        sPasso = 0

        For Loop1 = 0 To xc Step AngRes

            Add_PathVertex( _
                -(xt * N3DSin(CType(Loop1 * m_lAngResPrimitives, Int32))), _
                (xt * N3DCos(CType(Loop1 * m_lAngResPrimitives, Int32))), _
                0)
            NumVertici_Riga += 1
            LoopX += 1
            RawArray(LoopX) = NumVertici_Riga

        Next Loop1

        Add_Path(0, RawArray)

    End Sub

    ''' <summary>
    ''' Each instance gets its own precalculated data, which Get_ShapeIntersectRay reads back for
    ''' InvRadius and RadiusSQR.
    ''' </summary>
    Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As N3Dv1.N3DInstance.BaseInstance) As N3Dv1.N3DShape.N3DPrecalc.BasePrecalc

        Return New N3DShape.N3DPrecalc.SpherePerfect(v_Instance, Me)

    End Function


End Class
End namespace
