' Builds a sphere shape that is not made of triangles. Drawing uses three circular paths of radius
' 2000. Scanline and hit testing use a triangle mesh from Primitive.SphereMesh. Ray tracing solves
' the ray–sphere equation directly, using the instance's transformed centre and its precalculated
' squared and inverse radius. Dettaglio is clamped to 16–256, and changing it clears the shape and
' rebuilds both the paths and the mesh.
Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DShape.N3DPrecalc
Namespace N3DShape

''' <summary>
''' Creazione di una sfera NON a TRIANGOLI
''' </summary>
''' <remarks></remarks>
Public Class SpherePerfect
	Inherits Path

	' LOCAL VARIABLES

	Private m_Dettaglio As Integer
	''' <summary>
	''' Multiplies every angle passed to N3DSin and N3DCos in SpherePerfectCompute; both
	''' constructors set it to 1.
	''' </summary>
	Private m_lAngResPrimitives As Integer

	' STATIC CONSTANTS
	Const cstStartDimension = 2000
	Const cstResPrimitives = 100

	' ======================================================================================
	' CONSTRUCTORS
	' ======================================================================================
	Public Sub New()

		' modNow3D.Initialize runs before Initialize, which builds the geometry. The default
		' detail is 32.
		MyBase.New()

		' Inizializza Modulo
		Call modNow3D.Initialize()

		' DEFAULT VARIABLES
		Me.m_lAngResPrimitives = 1

		' Default Values 
		Me.m_Dettaglio = 32

		' INITIALIZE
		Call Initialize()

	End Sub

	Public Sub New(ByVal iDettaglio As Integer)

		' The given detail is stored as is and clamped inside Initialize.
		MyBase.New()

		' Inizializza Modulo
		Call modNow3D.Initialize()

		' DEFAULT VARIABLES
		Me.m_lAngResPrimitives = 1

		' Default Values Application
		Me.m_Dettaglio = iDettaglio

		' INITIALIZE
		Call Initialize()

	End Sub

	' ======================================================================================
	' INITIALIZE
	' ======================================================================================
	Private Sub Initialize()

		' The detail is clamped first, because both the path step and the mesh resolution depend
		' on it. ShapeHitTest is assigned the same value as ShapeScanLine, and the primitive is
		' disposed only after the mesh has been taken from it.
		Dim SpherePrimitive As N3Dv1.Primitive
		Try

			' Preconditions
			Me.m_Dettaglio = Clamp(Me.m_Dettaglio, 16, 256)

			' Compute Spera Perfetta
			Call Me.SpherePerfectCompute()

			' Compute Sfera Perfetta
			SpherePrimitive = New N3Dv1.Primitive()
			Me.ShapeScanLine = SpherePrimitive.SphereMesh(Me.m_Dettaglio)
			Me.ShapeHitTest = Me.ShapeScanLine
			SpherePrimitive.Dispose()
			SpherePrimitive = Nothing

		Catch ex As Exception
			Throw New N3DException.Exception(ex)
		End Try

	End Sub
	Public Overrides Sub Clear()

		Try

			' The base Clear is followed by Initialize, so after Clear the shape holds the full
			' sphere again, never an empty one.
			MyBase.Clear()

			' INITIALIZE
			Call Initialize()

		Catch ex As Exception
			Throw New N3DException.Exception(ex)
		End Try

	End Sub

	' ======================================================================================
	' RAY_TRACE
	' ======================================================================================
	Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As BaseInstance, ByVal v_RTRay As Ray, ByVal v_IntersectTest As BaseShape.IntersectTest, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint

		' Local variables
		Dim disc As Double, t0 As Single, t1 As Single
		Dim s As Single, t As Single, Radius As Single
		Dim OcX As Single, OcY As Single, OcZ As Single, B As Double
		Dim InvRadius As Single

		' Info intersection
		Dim Intersection As IntersectionPoint = Nothing

		' Precalc Values
		Dim Precalc As N3DPrecalc.SpherePerfect
		Precalc = objInstance.PrecalcShape
		InvRadius = Precalc.InvRadius
		Radius = Precalc.RadiusSQR

		' N.B. : le coordinate sono riferite all'Istanza
		Dim CenterSphere As Point3D
		CenterSphere = objInstance.TransformedPosition

		' oc = centre − origin. Treating D as unit length, B = −2(oc·D), c = |oc|² − r² and disc =
		' B² − 4c. The roots are t = (−B ± √disc)/2. For example, centre (0,0,10), origin 0, D
		' (0,0,1) and r² = 4 give B = −20, c = 96, disc = 16, and t0 = 8, t1 = 12.
		OcX = CenterSphere.X - v_RTRay.O.X
		OcY = CenterSphere.Y - v_RTRay.O.Y
		OcZ = CenterSphere.Z - v_RTRay.O.Z

		B = -2 * (OcX * v_RTRay.D.X + OcY * v_RTRay.D.Y + OcZ * v_RTRay.D.Z)
		disc = OcX * OcX + OcY * OcY + OcZ * OcZ - Radius

		disc = B * B - 4 * disc
		If (disc > 0) Then

			disc = System.Math.Sqrt(disc)
			t0 = (-B - disc) * 0.5
			t1 = (-B + disc) * 0.5

			' Roots of opposite sign mean the origin is inside the sphere, so there is only one
			' forward hit. A screen test from inside reports no hit.
			If (System.Math.Sign(t0) <> System.Math.Sign(t1)) Then
				Intersection.IntersectionCount = 1
				If v_IntersectTest = BaseShape.IntersectTest.ITestScreen Then
					Intersection.Distance = 1.0E+14
					Intersection.IntersectionCount = 0
					Return Intersection
				End If
			Else
				Intersection.IntersectionCount = 2
			End If

			' From inside, the forward root t1 is used as the hit distance.
			If (t0 < 0) Then t0 = t1

			If (t0 > 0) And (t1 > 0) Then
				' Punto di intersezione
				s = v_RTRay.O.X + t0 * v_RTRay.D.X
				t = v_RTRay.O.Y + t0 * v_RTRay.D.Y
				' Radius is reused here to hold the Z coordinate of the hit point.
				Radius = v_RTRay.O.Z + t0 * v_RTRay.D.Z
				Intersection.P.X = s
				Intersection.P.Y = t
				Intersection.P.Z = Radius

				' Distanza dall'occhio
				Intersection.Distance = t0

				' Normale di intersezione. 
				' N.B. : Non eseguo SQRT per la normalizzazione, in quanto, all'interno della SFERA !
				'				il vettore e' gia' normalizzato dall'operazione di intersezione.
				Intersection.N.X = -(s - CenterSphere.X) * InvRadius
				Intersection.N.Y = -(t - CenterSphere.Y) * InvRadius
				Intersection.N.Z = -(Radius - CenterSphere.Z) * InvRadius

			Else
				' 1.0E+14 is the distance this method reports whenever there is no usable hit.
				Intersection.Distance = 1.0E+14
				Intersection.IntersectionCount = 0
			End If
		Else
			' No Intersection
			Intersection.Distance = 1.0E+14
			Intersection.IntersectionCount = 0
		End If

		' Exit formula
		Return Intersection

	End Function

	' ======================================================================================
	' DATA
	' ======================================================================================
	Public Property Dettaglio() As Integer
		Get
			' Setting the value clamps it to 16–256 and calls Clear, which rebuilds the paths and
			' the mesh at the new detail.
			Return Me.m_Dettaglio
		End Get
		Set(ByVal Value As Integer)

			' Preconditions
			Me.m_Dettaglio = Clamp(Value, 16, 256)

			' Reset Shape
			Call Me.Clear()

		End Set
	End Property

	' ======================================================================================
	' COMPUTE
	' ======================================================================================
	Private Sub SpherePerfectCompute()

		Dim iDelta As Integer
		Dim iCount As Single
		Dim fRadius As Single
		Dim lIncremento As Single

		' The angle runs from 0 to 35999 in steps of 36000/Dettaglio. With detail 32 the step is
		' 1125, giving 32 vertices at angles 0 to 34875.
		lIncremento = 36000 / Me.m_Dettaglio
		iDelta = 35999
		fRadius = cstStartDimension

		' MERIDIANO YZ
		Call Me.Add_Path(0)	' 1.1.9.6 Corrected BugFix
		For iCount = 0 To iDelta Step lIncremento
			Call Me.Add_PathVertex(-fRadius * N3DSin(iCount * Me.m_lAngResPrimitives), 0, fRadius * N3DCos(iCount * Me.m_lAngResPrimitives))
		Next iCount

		' Add Meridiano Polare XY
		Call Me.Add_Path(0)	' 1.1.9.6 Corrected BugFix
		For iCount = 0 To iDelta Step lIncremento
			Call Me.Add_PathVertex(0, -fRadius * N3DSin(iCount * Me.m_lAngResPrimitives), fRadius * N3DCos(iCount * Me.m_lAngResPrimitives))
		Next iCount

		' Add Meridiano Equatore XZ
		Call Me.Add_Path(0)	' 1.1.9.6 Corrected BugFix
		For iCount = 0 To iDelta Step lIncremento
			Call Me.Add_PathVertex(-fRadius * N3DSin(iCount * Me.m_lAngResPrimitives), fRadius * N3DCos(iCount * Me.m_lAngResPrimitives), 0)
		Next iCount
	End Sub

	''' <summary>
	''' Each instance gets its own precalc object; Get_ShapeIntersectRay reads InvRadius and
	''' RadiusSQR from it.
	''' </summary>
	Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As BaseInstance) As BasePrecalc
		Return New N3DPrecalc.SpherePerfect(v_Instance, Me)
	End Function
End Class
End Namespace
