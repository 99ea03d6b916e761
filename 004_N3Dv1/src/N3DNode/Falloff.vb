Option Explicit On

Imports N3DXML
Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.N3DColor

Namespace N3DNode

    ' /// <summary>
    ' /// calculate Falloff
    ' /// </summary>
    Public NotInheritable Class Falloff
        Inherits SingleUnit

        Public Enum FallOffTypeEnum
            ''' <summary>
            ''' The values start at 1, so the enum default of 0 matches no member and Get_Value
            ''' returns 0 for it.
            ''' </summary>
            Cosine = 1
            FresnelIor = 2
            FresnelStandard = 3
            FresnelConductor = 4
        End Enum

        '////////////////////////////////////// Child class
#Region "Variable"

        '/// <summary>Type of Falloff</summary>
        Private m_FallOffType As FallOffTypeEnum
        '/// <summary>Force of reflection during Fresnel Reflection </summary>
        Private m_FresnelRefractionIndex As Single
        '/// <summary>Rate of absorption of light during Fresnel Reflection</summary>
        Private m_FresnelAbsorptionIndex As Single

        ' /// <summary>Normal</summary>
        Public ReadOnly In_N As N3DConnection.Point3D
        ' /// <summary>Direction</summary>
        Public ReadOnly In_V As N3DConnection.Point3D

        '/// <summary>Constant of the standard Fresnel function</summary>
        Private Const Kf As Single = 1.12F

#End Region

#Region "Constructors"
        '/// <summary>
        '/// Sub New
        '/// </summary>
        Public Sub New()
            MyBase.New()

            ' /////////////////////////////////////////////////
            ' ///// add In connection
            In_N = New N3DConnection.Point3D(Me)
            m_colInConnection.Add(In_N, "Normal")
            ' /// add In connection
            In_V = New N3DConnection.Point3D(Me)
            m_colInConnection.Add(In_V, "Direction")

            ' /// init node
            modNow3D.Initialize()
            Initialize()
        End Sub

        '/// <summary>
        '/// Initialize node
        '/// </summary>
        Private Sub Initialize()
            Try
                m_Name = "Falloff"
                m_OldKey = m_Name
                m_strKey = m_Name

                ' /// init mask point
                In_N.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                In_V.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                m_FallOffType = FallOffTypeEnum.Cosine
                ' Stored values are scaled down before use. The refraction index is divided by
                ' 100, so 155 becomes 1.55, and the absorption index is divided by 10, so 1
                ' becomes 0.1.
                m_FresnelRefractionIndex = 155
                m_FresnelAbsorptionIndex = 1
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        '/// <summary>
        '/// Clear node
        '/// </summary>
        Public Overrides Sub Clear()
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
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#End Region

#Region "Properties"

        '/// <summary>
        '/// Falloff FallOffTypeEnum
        '/// </summary>
        Public Property FallOffType() As FallOffTypeEnum
            Get
                Return m_FallOffType
            End Get
            Set(ByVal Value As FallOffTypeEnum)
                m_FallOffType = Value
            End Set
        End Property

        '/// <summary>
        '/// factor for fresnel reflections
        '/// </summary>
        Public Property FresnelRefractionIndex() As Single
            Get
                Return m_FresnelRefractionIndex
            End Get
            Set(ByVal Value As Single)
                m_FresnelRefractionIndex = Value
            End Set
        End Property

        '/// <summary>
        '/// absorption during fresnel reflection
        '/// </summary>
        Public Property FresnelAbsorptionIndex() As Single
            Get
                Return m_FresnelAbsorptionIndex
            End Get
            Set(ByVal Value As Single)
                m_FresnelAbsorptionIndex = Value
            End Set
        End Property

#End Region

#Region "N3D"
        '/// <summary>
        '/// Get node elaboration
        '/// </summary>
        Protected Overrides Sub GetElaborationUnit()
            Dim lN, lV As Point3D
            Dim lResult As Single

            ' Both vectors are normalized so their dot product is the cosine of the angle between
            ' them.
            lN = In_N.GetValue : lN.Normalize()
            lV = In_V.GetValue : lV.Normalize()
            lResult = Get_Value(lN, lV)

            Out_Single.SetValue(lResult)
        End Sub


        '/// <summary>
        '/// Get node elaboration
        '/// </summary>
        Friend Function Get_Value(ByRef N As Point3D, ByRef V As Point3D) As Single
            Dim lL As Point3D
            Dim lCosT As Single

            Select Case m_FallOffType
                Case FallOffTypeEnum.Cosine
                    ' This gives 0 when the direction matches the normal and 1 at a right angle.
                    Return (1 - N.DOT(V))

                Case FallOffTypeEnum.FresnelIor
                    lCosT = N.DOT(V)

                    ' The same scale applies as for the conductor case: a stored 155 is passed as
                    ' an index of 1.55.
                    Return Get_Fresnel(m_FresnelRefractionIndex / 100.0F, lCosT)

                Case FallOffTypeEnum.FresnelStandard
                    lCosT = N.DOT(V)

                    Return Fresnel(lCosT)

                Case FallOffTypeEnum.FresnelConductor
                    lL = Point3D.GetVectorReflected(V, N) : lL.Invert()

                    ' The reflected vector is inverted before use, and both stored indices are
                    ' scaled down: the refraction index by 100 and the absorption index by 10.
                    Return F_c_R(N, lL, m_FresnelRefractionIndex / 100.0F, m_FresnelAbsorptionIndex / 10.0F)

                ' A type with no case falls through, and the function returns 0, the default value
                ' for Single.
                Case Else
            End Select
        End Function

        '/// <summary>
        '/// Fresnel's reflection
        '/// create a function that allows graduated transparency in border zone of an object or allows variation of reflection 
        '/// </summary>
        Private Function Get_Fresnel(ByVal sIOR As Single, ByVal C As Single) As Single
            Dim lSinT2 As Single
            Dim lRs, lRp As Single

            ' This is n² + c² - 1. A negative value is replaced by 1 instead of taking its square
            ' root.
            lSinT2 = sIOR * sIOR + C * C - 1

            If lSinT2 < 0 Then
                lSinT2 = 1
            Else
                lSinT2 = CSng(System.Math.Sqrt(lSinT2))
            End If

            ' For n = 1.55 and c = 1: the square root is 1.55, lRs = (0.55 / 2.55)² ≈ 0.0465, lRp
            ' = 1, and the result is about 0.0465.
            lRs = (lSinT2 - C) * (lSinT2 - C) / ((lSinT2 + C) * (lSinT2 + C))
            lRp = (C * (lSinT2 + C) - 1) / (C * (lSinT2 - C) + 1)

            '/////////////////////////////////////////
            lRs = lRs * (1 + (lRp * lRp)) * 0.5F

            ' The result is limited to the range 0 to 1.
            Return Clamp(lRs, 0, 1)
        End Function

        '/// <summary>
        '/// Fresnel's function reflaction
        '/// </summary>
        Private Function Fresnel(ByVal X As Single) As Single
            ' ///////////////////////////
            Return (1.0F / ((1.0F - X - Kf) * (1.0F - X - Kf)) - 1.0F / (Kf * Kf)) / (1.0F / ((1.0F - Kf) * (1.0F - Kf)) - 1.0F / (Kf * Kf))

        End Function

        '/// <summary>
        '/// try of fresnel conductor
        '/// </summary>
        '/// <remarks>
        '/// nt    index of refraction of the conductor medium
        '/// k     extinction coefficient of the conductor medium
        '/// </remarks>
        Public Function F_c_pl(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
            Dim lNdotL As Single
            Dim lA As Single

            lNdotL = N.DOT(L)
            lA = (nt * nt + k * k) * lNdotL * lNdotL

            ' The squared cosine is scaled by n² + k² here, while F_c_pp adds it unscaled. Keep
            ' both forms when changing either function.
            Return (lA - 2.0F * nt * lNdotL + 1.0F) / (lA + 2.0F * nt * lNdotL + 1.0F)
        End Function

        '/// <summary>
        '/// try of fresnel conductor
        '/// </summary>
        '/// <remarks>
        '/// nt    index of refraction of the conductor medium
        '/// k     extinction coefficient of the conductor medium
        '/// </remarks>
        Public Function F_c_pp(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
            Dim lNdotL As Single
            Dim lA As Single

            lNdotL = N.DOT(L)
            lA = nt * nt + k * k

            Return (lA - 2.0F * nt * lNdotL + lNdotL * lNdotL) / (lA + 2.0F * nt * lNdotL + lNdotL * lNdotL)
        End Function

        '/// <summary>
        '/// try of fresnel conductor
        '/// </summary>
        Public Function F_c_R(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
            ' The two conductor terms are averaged with equal weight.
            Return (F_c_pl(N, L, nt, k) + F_c_pp(N, L, nt, k)) * 0.5F
        End Function

#End Region

#Region "Load & Save Schemas"


        '/// <summary>
        '/// Define Schema to read a class's XML
        '/// </summary>
        '/// <param name="Schemas">list of current schemas */</param>
        '/// <remarks>if a new version of the class is defined, then a class need to redefine only serialized informations and override LoadFromXML and SaveToXML as much as possible recall the function of base class that imlements similar features</remarks>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))
            Dim lSchema As N3DXML.N3DSchemaType

            ' Version 1.1 is the current schema and adds the SingleUnit inner schema. Version 1.0
            ' stays registered below for reading older files.
            lSchema = New N3DSchemaType("N3Dv1.N3DNode.Falloff", "Schemas/N3Dv1.N3DNode.Falloff.v1.1.xsd", Nothing, 1.1F, "")

            lSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleUnit", "Schemas/N3Dv1.N3DNode.SingleUnit.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(lSchema)

            ' /// previous versions
            lSchema = New N3DSchemaType("N3Dv1.N3DNode.Falloff", "Schemas/N3Dv1.N3DNode.Falloff.v1.0.xsd", Nothing, 1.0F, "")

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
            ' The type is written as its member name, such as "Cosine", not as a number.
            MyBase.WriteAttributes(Attributes)

            ' /// FallOff type
            Attributes.Add(New N3DXMLAttribute("fallofftype", m_FallOffType.ToString))

            ' /// FresnelIor Ior
            Attributes.Add(New N3DXMLAttribute("fresnel_ior", m_FresnelRefractionIndex.ToString(g_EngCultureInfo)))


            ' /// FresnelIor Ioa
            Attributes.Add(New N3DXMLAttribute("fresnel_ioa", m_FresnelAbsorptionIndex.ToString(g_EngCultureInfo)))

        End Sub

        '/// <summary>
        '/// Read current class properties from XML
        '/// </summary>
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)
            ' Enum.Parse matches the member name written by WriteAttributes. Renaming a member
            ' breaks loading of files that used it, and an unknown name makes Enum.Parse throw an
            ' ArgumentException.
            m_FallOffType = [Enum].Parse(GetType(FallOffTypeEnum), Attributes.Read("fallofftype", True))
            ' The culture used here matches the one used when writing, so the decimal separator is
            ' the same either way.
            m_FresnelRefractionIndex = Single.Parse(Attributes.Read("fresnel_ior", True), g_EngCultureInfo)
            m_FresnelAbsorptionIndex = Single.Parse(Attributes.Read("fresnel_ioa", True), g_EngCultureInfo)

            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

    End Class

End Namespace
