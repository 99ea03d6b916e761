' Converts a 3D point from the Point input into 2D texture coordinates on the Point output, using
' the selected spherical, cylindrical, planar or probe mapping. GetElaboration reads both inputs,
' maps the point through Get_EnvironmentTexel, then repeats the result by the Pattern input
' through Get_Texel before publishing it. The mapping type is the only extra state. It defaults to
' spherical, is reset by Clear and round-trips through the mappingtype XML attribute.
Namespace N3DNode
    Public NotInheritable Class XYZ2UV
        Inherits BaseNode
        Public Enum MappingEnum
            Spherical = 0
            Cylindrical = 1
            Planar = 2
            Probe = 3
        End Enum
        Public ReadOnly Out_PointF2D As New N3DConnection.PointF2D(Me)
        Public ReadOnly In_Point3D As New N3DConnection.Point3D(Me)
        Public ReadOnly In_Pattern As New N3DConnection.PointF2D(Me)
        Private m_MappingType As MappingEnum
#Region "Constructors"
        ''' <summary>
        ''' Connections are added to the base collections before Initialize, which sets their
        ''' default values through them.
        ''' </summary>
        Sub New()
            MyBase.New()
            m_colOutConnection.Add(Out_PointF2D, "Point", False)
            m_colInConnection.Add(In_Point3D, "Point", False)
            m_colInConnection.Add(In_Pattern, "Pattern", False)
            modNow3D.Initialize()
            Initialize()
        End Sub
        Private Sub Initialize()
            Try
                m_Name = "XYZ2UV"
                In_Point3D.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                In_Pattern.SetValue(New PointF2D(1.0F, 1.0F))
                m_MappingType = MappingEnum.Spherical
            Catch ex As System.Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub
        ' Clear
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub
        ' Dispose
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Connections are disposed only on the first explicit dispose. The base is called
            ' every time, and the flag is set after it.
            If Not Me.m_Disposed Then
                If disposing Then
                    Out_PointF2D.Dispose()
                    In_Point3D.Dispose()
                    In_Pattern.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
#End Region
#Region "Properties"
        Public Property MappingType() As MappingEnum
            Get
                Return m_MappingType
            End Get
            Set(ByVal Value As MappingEnum)
                m_MappingType = Value
            End Set
        End Property


#End Region
#Region "Methods"
        Public Overrides Sub GetElaboration()
            Dim p3D As Point3D = In_Point3D.GetValue
            Dim Pattern As PointF2D = In_Pattern.GetValue
            Dim p2D As PointF2D = Get_EnvironmentTexel(p3D)
            ' With dimensions of 1x1, the Mod step in Get_Texel keeps only the fractional part of
            ' each repeated coordinate.
            Get_Texel(p2D, New Point2D(1, 1), Pattern)
            Out_PointF2D.SetValue(p2D)
        End Sub
        ''' <summary>
        ''' Scales each coordinate by pDim. For an axis whose pattern exceeds 1, it then multiplies
        ''' by the pattern and wraps the whole part with Mod pDim. Example with pDim 1 and pattern X
        ''' 3: X 0.7 becomes 2.1, Fix gives 2, 2 Mod 1 is 0, so X ends at 0.1. The result goes back
        ''' to the caller through ByRef.
        ''' </summary>
        Friend Sub Get_Texel(ByRef p2D As PointF2D, ByVal pDim As Point2D, ByVal pPattern As PointF2D)
            With p2D
                'Map texel to material world
                .X = .X * pDim.X
                .Y = .Y * pDim.Y
                Dim F As Integer
                If pPattern.X > 1.0F Then
                    .X = .X * pPattern.X
                    F = Fix(.X)
                    .X = (F Mod pDim.X) + (.X - F)
                End If
                If pPattern.Y > 1.0F Then
                    .Y = .Y * pPattern.Y
                    F = Fix(.Y)
                    .Y = (F Mod pDim.Y) + (.Y - F)
                End If
            End With
        End Sub
        ''' <summary>
        ''' Because the parameter is ByRef, negating Y and Z in the spherical and cylindrical cases
        ''' also changes the caller's variable.
        ''' </summary>
        Private Function Get_EnvironmentTexel(ByRef vVector As Point3D) As PointF2D
            Dim X, Y As Single
            Select Case m_MappingType
                Case MappingEnum.Spherical
                    'Bisogna invertire l'asse delle Y a causa del mancato match con il System di Direct3D
                    vVector.Y = -vVector.Y
                    vVector.Z = -vVector.Z
                    Dim Radial As Single = vVector.Length
                    Dim tmpAngle, Angle As Single
                    ' A zero-length vector would divide by zero below, so it maps straight to (0,
                    ' 0).
                    If Radial = 0 Then
                        X = 0
                        Y = 0
                    Else
                        Angle = vVector.Y / Radial
                        Angle = CSng(Degree(ArcCos(Angle)) * 2)
                        tmpAngle = CercaAngolo(vVector.X, vVector.Z)
                        ' 0.0027777778 is 1/360, so the doubled angle and the CercaAngolo result
                        ' are scaled as fractions of 360; for example, 180 becomes 0.5.
                        Y = Angle * 0.0027777778F
                        X = tmpAngle * 0.0027777778F
                    End If
                Case MappingEnum.Planar
                    ' Shifts by 0.5, so a point with X and Z in -0.5..0.5 lands in 0..1; Y is
                    ' ignored. Example: (0.25, y, -0.5) gives (0.75, 0).
                    X = vVector.X + 0.5F
                    Y = vVector.Z + 0.5F
                Case MappingEnum.Cylindrical
                    'Bisogna invertire l'asse delle Y a causa del mancato match con il System di Direct3D
                    vVector.Y = -vVector.Y
                    vVector.Z = -vVector.Z
                    Dim tmpAngle As Single = CercaAngolo(vVector.X, vVector.Z)
                    X = tmpAngle * 0.0027777778F
                    ' With Y already negated, this is 0.5 plus the original Y, clamped with bounds
                    ' 0 and 1. An original Y of 0.2 gives 0.7, and 0.8 gives 1.
                    Y = Clamp(CSng(0.5 - vVector.Y), 0, 1)
                Case MappingEnum.Probe
                    Dim invLen, lenSquared As Single
                    lenSquared = vVector.X * vVector.X + vVector.Y * vVector.Y
                    ' A direction with no X or Y part maps to the probe centre (0.5, 0.5).
                    If lenSquared > 0 Then
                        ' 0.318309886183791 is 1/π. The arccosine of Z times 1/π is divided by the
                        ' XY length, so X and Y keep the direction of (X, Y), lie at a distance
                        ' from 0.5 set by Z, and are centred at 0.5.
                        invLen = CSng(0.318309886183791R * CDbl(ArcCos(vVector.Z)) / Math.Sqrt(lenSquared))
                        X = CSng(0.5 + vVector.X * invLen * 0.5F)
                        Y = CSng(0.5 + vVector.Y * invLen * 0.5F)
                    Else
                        X = 0.5F
                        Y = 0.5F
                    End If
            End Select
            Get_EnvironmentTexel = New PointF2D(X, Y)
        End Function
        ''' <summary>
        ''' Wraps 1 - offset/length using its fractional part: 1.25 becomes 0.25 and -0.25 becomes
        ''' 0.75.
        ''' </summary>
        Private Function GetTexelY(ByVal sYLength As Single, ByVal sOffSetY As Single) As Single
            Dim sCalc As Single = (1 - (sOffSetY / sYLength))
            If sCalc > 1 Then sCalc = sCalc - Fix(sCalc)
            If sCalc < 0 Then sCalc = 1 + (sCalc - Fix(sCalc))
            Return sCalc
        End Function
        ''' <summary>
        ''' Appends two entries for the same type, v1.1 first and then v1.0, each with the same
        ''' three inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            Dim nSchema As N3DXML.N3DSchemaType
            nSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.XYZ2UV", "Schemas/N3Dv1.N3DNode.XYZ2UV.v1.1.xsd", Nothing, 1.1F, "")
            nSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)()
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(nSchema)
            'Previous Version
            nSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.XYZ2UV", "Schemas/N3Dv1.N3DNode.XYZ2UV.v1.0.xsd", Nothing, 1.0F, "")
            nSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)()
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(nSchema)
        End Sub
#End Region
#Region "XML"
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            ' The enum name, such as Cylindrical, is written so ReadAttributes can parse it back.
            Attributes.Add(New N3DXML.N3DXMLAttribute("mappingtype", m_MappingType.ToString))
        End Sub
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            Dim v_MappingType As String = Attributes.Read("mappingtype", False)
            ' A missing attribute keeps the current mapping, while an unknown name makes
            ' Enum.Parse throw. The mapping is read before the base attributes.
            If v_MappingType IsNot Nothing Then m_MappingType = System.Enum.Parse(GetType(MappingEnum), v_MappingType)
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region
    End Class
End Namespace
