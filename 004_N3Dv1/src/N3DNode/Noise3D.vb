' Produces a smooth 3D noise value in 0..1 for the point on the Point input, written to
' Out_Single. Recalc builds, from Resolution and Seed, a shuffled permutation table and a table of
' random unit gradient vectors, and it runs when Resolution or Seed is set or when the Pattern
' connection raises onValueChanged. Get_Noise divides the point by the Pattern value, finds its
' lattice cell, dots each corner's gradient with the offset from that corner, and blends the eight
' results with a smoothstep curve. Get_Noise only works once Recalc has filled both tables, and
' ReadAttributes sets the fields without calling Recalc.
Option Explicit On

Imports N3DXML
Imports N3Dv1.N3DNode.N3DConnection


Namespace N3DNode

    ' /// <summary>
    ' /// calculate 3D noise
    ' /// </summary>
    Public NotInheritable Class Noise3D
        Inherits SingleUnit

        '////////////////////////////////////// Child class
#Region "Variable"

        '/// <summary>Tabella valori casuali</summary>
        Private N3DPermutation() As Integer
        '/// <summary>Tabella dei versori osimmetrici</summary>
        Private N3DWavelet() As Point3D

        ' /// <summary>Point in space</summary>
        Public ReadOnly In_P As N3DConnection.Point3D
        ' /// <summary>In Pattern</summary>
        Private WithEvents m_In_Pattern As N3DConnection.Single

        '/// <summary>Curvature Nodes Grid resolution </summary>
        Private m_Resolution As Integer
        '/// <summary>Noise Seed</summary>
        Private m_Seed As Integer

#End Region

#Region "Constructors"
        '/// <summary>
        '/// Sub New
        '/// </summary>
        Public Sub New()
            MyBase.New()

            ' /////////////////////////////////////////////////
            ' ///// add In connection
            m_In_Pattern = New N3DConnection.Single(Me, False)
            m_colInConnection.Add(m_In_Pattern, "Pattern")
            ' /// add In connection
            In_P = New N3DConnection.Point3D(Me)
            m_colInConnection.Add(In_P, "Point")

            ' /// init node
            modNow3D.Initialize()
            ' Runs after both connections exist, because Initialize writes default values into
            ' them.
            Initialize()
        End Sub

        '/// <summary>
        '/// Initialize node
        '/// </summary>
        Private Sub Initialize()
            Try
                m_Name = "Noise3D"
                m_OldKey = m_Name
                m_strKey = m_Name

                ' /// init mask point
                In_P.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                ' Recalc sizes both tables from this value, and Get_Noise wraps lattice indices
                ' with Mod (m_Resolution - 1), so it must be at least 2 or that Mod divides by
                ' zero.
                m_Resolution = 256
                ' Recalc negates the absolute value of this to reseed Rnd, so the same seed always
                ' rebuilds the same tables; Integer.MinValue makes Math.Abs throw.
                m_Seed = -1515149170
                ' The Pattern value divides every coordinate in Get_Noise, so larger values give
                ' larger noise features, and zero must be avoided.
                m_In_Pattern.SetValue(200.0F)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        '/// <summary>
        '/// Clear node
        '/// </summary>
        Public Sub Clear()
            ' Restores the defaults of Initialize after the base class has cleared its own state.
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        '/// <summary>
        '/// Disopose
        '/// </summary>
        '/// <param name="disposing"></param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (Me.m_Disposed) Then
                If (disposing) Then
                    ' Both branches drop the references to the two tables, so the node cannot
                    ' compute noise after disposal.
                    N3DPermutation = Nothing
                    N3DWavelet = Nothing
                End If

                'Free shared property code reference in N3D
                N3DPermutation = Nothing
                N3DWavelet = Nothing

            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#End Region

#Region "Properties"

        '/// <summary>
        '/// Grid resolution
        '/// </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Property Resolution() As Integer
            Get
                Return m_Resolution
            End Get
            Set(ByVal Value As Integer)
                ' Each set rebuilds both tables at once, a cost that grows with the resolution.
                m_Resolution = Value
                Recalc()
            End Set
        End Property

        '/// <summary>
        ' Gets or sets Noise Seed
        '/// </summary>
        Public Property Seed() As Integer
            Get
                Return m_Seed
            End Get
            Set(ByVal Value As Integer)
                ' A new seed gives a different but repeatable pattern, because Recalc reseeds Rnd
                ' from it.
                m_Seed = Value
                Recalc()
            End Set
        End Property

        '/// <summary>
        '/// Pattern
        '/// </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property In_Pattern() As N3DConnection.Single
            Get
                Return m_In_Pattern
            End Get
        End Property

#End Region

#Region "N3D"

        '/// <summary>
        '/// Get node elaboration
        '/// </summary>
        Protected Overrides Sub GetElaborationUnit()
            Dim lPoint As Point3D = In_P.GetValue
            Dim lResult As Single

            ' Gets the Pattern value from the connection on every call, so a change to it takes
            ' effect at the next elaboration.
            lResult = Get_Noise(m_In_Pattern.GetValue, lPoint.X, lPoint.Y, lPoint.Z) 'interno da -1 a 1
            ' Maps -1..1 to 0..1, for example -0.4 becomes 0.3; nothing clamps values outside that
            ' range.
            lResult = (lResult + 1) * 0.5F 'interno da 0 a 1

            Out_Single.SetValue(lResult)

        End Sub

        '/// <summary>
        '/// Event on change value
        '/// </summary>
        Private Sub m_In_Pattern_onValueChanged() Handles m_In_Pattern.onValueChanged
            ' Rebuilds the tables from the current Resolution and Seed; the Pattern value itself
            ' only scales coordinates inside Get_Noise.
            Recalc()
        End Sub

#End Region

#Region "Private"


        ''' <summary>
        ''' Each axis is scaled, offset and split into a lattice index and a fraction. The
        ''' permutation table hashes the index pairs into gradient slots, the gradients are dotted
        ''' with the offsets to the eight cell corners, and the results are blended along x, then y,
        ''' then z.
        ''' </summary>
        Private Function Get_Noise(ByVal lPattern As Single, _
                                                ByVal PX As Single, _
                                                ByVal PY As Single, _
                                                ByVal PZ As Single) As Single
            Dim c00 As Single
            Dim c01 As Single
            Dim c10 As Single
            Dim c11 As Single
            Dim c0 As Single
            Dim c1 As Single
            Dim A0 As Integer
            Dim B0 As Integer
            Dim A1 As Integer
            Dim B1 As Integer
            Dim AA0 As Integer
            Dim AA1 As Integer
            Dim BB0 As Integer
            Dim BB1 As Integer
            Dim AB0 As Integer
            Dim AB1 As Integer
            Dim c0l As Integer
            Dim c1l As Integer
            Dim f As Integer
            Dim s As Integer
            Dim x As Single
            Dim y As Single
            Dim z As Single
            Dim u As Single
            Dim v As Single
            Dim t As Single
            Dim tt As Single

            ' Example with Resolution 256, Pattern 200 and PX 50: t is 10000.25, and 10000 Mod 255
            ' gives A0 = 55 and A1 = 56, with x = 0.25 and u = -0.75. The 10000 offset keeps
            ' moderate negative inputs positive, but at that size a Single resolves fractions only
            ' to about 1/1024.
            t = PX / lPattern + 10000.0!
            ' Only values below -10000 after scaling reach this branch, and taking the absolute
            ' value mirrors them.
            If t < 0.0! Then
                t = -t
            End If
            A0 = CInt(Fix(t) Mod (m_Resolution - 1))
            A1 = (A0 + 1) Mod (m_Resolution - 1)
            x = t - Fix(t)
            u = x - 1.0!

            t = PY / lPattern + 10000.0!
            If t < 0.0! Then
                t = -t
            End If
            B0 = CInt(Fix(t) Mod (m_Resolution - 1))
            B1 = (B0 + 1) Mod (m_Resolution - 1)
            y = t - Fix(t)
            v = y - 1.0!

            t = PZ / lPattern + 10000.0!
            If t < 0.0! Then
                t = -t
            End If
            s = CInt(Fix(t) Mod (m_Resolution - 1))
            f = (s + 1) Mod (m_Resolution - 1)
            z = t - Fix(t)
            tt = z - 1.0!


            ' /// It sorts out where to access the array
            ' /// Allows a call to be done with the minimum of operations
            AA0 = N3DPermutation(A0)
            AA1 = N3DPermutation(A1)

            BB0 = N3DPermutation(AA0 + B0)
            BB1 = N3DPermutation(AA1 + B0)
            AB0 = N3DPermutation(AA0 + B1)
            AB1 = N3DPermutation(AA1 + B1)

            Dim sx2, sy2, sz2 As Single

            ' Smoothstep weight 3x² - 2x³, which has zero slope at both ends so the cells join
            ' smoothly; x = 0.25 gives 0.15625.
            sx2 = x * x * (3.0F - 2.0F * x)
            sy2 = y * y * (3.0F - 2.0F * y)
            sz2 = z * z * (3.0F - 2.0F * z)

            ' //////////////////////////////////////////////////
            ' we extract c00 value

            Dim c000, c001 As Single
            ' The z offset is z here and tt for the far face; the y offset is y for the BB rows
            ' and v for the AB rows.
            c0l = BB0 + s
            c000 = x * N3DWavelet(c0l).X _
                + y * N3DWavelet(c0l).Y _
                + z * N3DWavelet(c0l).Z
            c1l = BB1 + s
            c001 = u * N3DWavelet(c1l).X _
                + y * N3DWavelet(c1l).Y _
                + z * N3DWavelet(c1l).Z

            ' Blends the A0 and A1 corners along x; the same pattern repeats for the other three
            ' corner pairs.
            c00 = c000 + sx2 * (c001 - c000)

            ' /// we extract c01 value

            Dim c010, c011 As Single
            c0l = AB0 + s
            c010 = x * N3DWavelet(c0l).X _
                 + v * N3DWavelet(c0l).Y _
                 + z * N3DWavelet(c0l).Z
            c1l = AB1 + s
            c011 = u * N3DWavelet(c1l).X _
                 + v * N3DWavelet(c1l).Y _
                 + z * N3DWavelet(c1l).Z

            c01 = c010 + sx2 * (c011 - c010)

            ' Blends along y on the near z face; c1 below does the same for the far face.
            c0 = c00 + sy2 * (c01 - c00)

            ' //////////////////////////////////////////////////
            ' we extract c10 value

            Dim c100, c101 As Single
            c0l = BB0 + f
            c100 = x * N3DWavelet(c0l).X _
                 + y * N3DWavelet(c0l).Y _
                 + tt * N3DWavelet(c0l).Z
            c1l = BB1 + f
            c101 = u * N3DWavelet(c1l).X _
                 + y * N3DWavelet(c1l).Y _
                 + tt * N3DWavelet(c1l).Z

            c10 = c100 + sx2 * (c101 - c100)

            ' /// we extract c11 value

            Dim c110, c111 As Single
            c0l = AB0 + f
            c110 = x * N3DWavelet(c0l).X _
                + v * N3DWavelet(c0l).Y _
                + tt * N3DWavelet(c0l).Z
            c1l = AB1 + f
            c111 = u * N3DWavelet(c1l).X _
                + v * N3DWavelet(c1l).Y _
                + tt * N3DWavelet(c1l).Z

            c11 = c110 + sx2 * (c111 - c110)

            c1 = c10 + sy2 * (c11 - c10)


            ' Blends the two z faces and scales by 1.5; the Double result is narrowed to Single on
            ' return.
            Return (1.5 * (c0 + sz2 * (c1 - c0)))

        End Function

        '/// <summary>
        '/// Recalculate base values
        '/// </summary>
        Private Sub Recalc()
            Dim i As Integer
            Dim j As Integer
            Dim h As Integer
            Dim k As Integer
            Dim r As Single
            Dim v(2) As Single

            ' Both tables get 2j + 3 slots, and the copy loop below fills slots up to 2j + 1.
            j = m_Resolution
            ReDim N3DPermutation(j + j + 2)
            ReDim N3DWavelet(j + j + 2)

            ' /// reset random generator
            r = Rnd(-Math.Abs(m_Seed))

            ' /// Create an arry of points uniformly distributed
            ' /// inside the unit sphere
            For i = 0 To j - 1
' Rejection sampling draws three components in -1..1 and starts again whenever the point falls
' outside the unit sphere, so the normalized directions are spread evenly over the sphere.
createN3DSphereLab:
                For k = 0 To 2
                    v(k) = (Rnd() * (j + j) - j) / j
                Next
                r = v(0) * v(0) + v(1) * v(1) + v(2) * v(2)
                If (r > 1.0!) Then GoTo createN3DSphereLab
                ' Dividing by the length makes every gradient a unit vector.
                r = Math.Sqrt(r)

                ' /// normalization
                With N3DWavelet(i)
                    .X = v(0) / r
                    .Y = v(1) / r
                    .Z = v(2) / r
                End With ' N3DWavelet(i)
            Next i

            ' /// sequence of random unique values preparation
            ' /// randomly arranged
            For i = 0 To j - 1
                ' The table starts as the identity; the loop below only swaps entries, so it stays
                ' a permutation of 0..j-1.
                N3DPermutation(i) = i
            Next i
            For i = j - 1 To 1 Step -1
                h = N3DPermutation(i)
                ' The swap partner is drawn from the whole range 0..j-1 on every step.
                k = CInt(Int(Rnd() * j))
                N3DPermutation(i) = N3DPermutation(k)
                N3DPermutation(k) = h
            Next i

            ' /// values are CC and copied into the boundaries
            For i = 0 To j + 1
                ' Copies the first j + 2 entries of each table to slots j onward, so the index
                ' sums in Get_Noise can reach past j without a Mod.
                N3DPermutation(j + i) = N3DPermutation(i)
                N3DWavelet(j + i) = N3DWavelet(i)
            Next i

            ' /// reset random generator
            Randomize()
        End Sub


#End Region

#Region "Load & Save Schemas"

        '/// <summary>
        '/// Define Schema to read a class's XML
        '/// </summary>
        '/// <param name="Schemas">list of current schemas */</param>
        '/// <remarks>if a new version of the class is defined, then a class need to redefine only serialized informations and override LoadFromXML and SaveToXML as much as possible recall the function of base class that imlements similar features</remarks>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))
            Dim lSchema As N3DXML.N3DSchemaType

            ' The current 1.1 schema, which also includes the SingleUnit inner schema, is added
            ' first.
            lSchema = New N3DSchemaType("N3Dv1.N3DNode.Noise3D", "Schemas/N3Dv1.N3DNode.Noise3D.v1.1.xsd", Nothing, 1.1F, "")

            lSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleUnit", "Schemas/N3Dv1.N3DNode.SingleUnit.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(lSchema)

            ' /// previous versions
            lSchema = New N3DSchemaType("N3Dv1.N3DNode.Noise3D", "Schemas/N3Dv1.N3DNode.Noise3D.v1.0.xsd", Nothing, 1.0F, "")

            lSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(lSchema)
        End Sub


        '/// <summary>
        '/// Write current class properties to XML
        '/// </summary>
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
            ' Resolution and Seed are formatted with g_EngCultureInfo, the same culture
            ' ReadAttributes parses with, so both values round-trip.
            MyBase.WriteAttributes(Attributes)

            ' /// Resolution
            Attributes.Add(New N3DXMLAttribute("resolution", m_Resolution.ToString(g_EngCultureInfo)))

            ' /// Seed
            Attributes.Add(New N3DXMLAttribute("seed", m_Seed.ToString(g_EngCultureInfo)))

        End Sub

        '/// <summary>
        '/// Read current class properties from XML
        '/// </summary>
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
            ' /// Resolution
            m_Resolution = Integer.Parse(Attributes.Read("resolution", True), g_EngCultureInfo)

            ' /// Seed
            m_Seed = Integer.Parse(Attributes.Read("seed", True), g_EngCultureInfo)

            ' Resolution and Seed are assigned to the fields directly, bypassing the property
            ' setters, so Recalc does not run here and the tables keep their previous contents.
            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

    End Class

End Namespace
