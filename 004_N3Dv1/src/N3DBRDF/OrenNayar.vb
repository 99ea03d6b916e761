' Evaluates an Oren–Nayar rough diffuse term whose roughness comes from a single-value map named
' Rough. Initialize creates that map and registers it in the inherited map collection, and Clear
' and Dispose keep the field and the collection in step. BRDFD reads N, V and L from the render
' session, gets polar and azimuth angles from Get_ThetaPhi, and combines them with the roughness
' into a gray value clamped at zero. The sampling method returns a fixed sample, and SetSchemas
' registers three schema versions.
Option Strict On
Option Explicit On

Imports N3Dv1.N3DException
Imports N3Dv1.N3DBSDF
Imports N3Dv1.N3DColor

Namespace N3DBRDF
    Public Class OrenNayar : Inherits N3DBRDF.BaseBRDFD
#Region " Declares "
        ''' <summary>
        ''' Roughness map, kept in m_colMap under the key Rough and disposed with this object.
        ''' </summary>
        Private m_RoughMap As N3DMap.Single
#End Region

#Region " Constructors "
        Public Sub New()
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
            MyBase.New(v_ParentNameSpace)

            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Any previous Rough entry is removed from the collection and disposed before a new one is
        ''' added, so repeated Clear calls leave a single Rough entry with intensity 1.0.
        ''' </summary>
        Private Sub Initialize()
            Try
                If Not m_RoughMap Is Nothing Then
                    m_colMap.Remove("Rough")
                    m_RoughMap.Dispose()
                    m_RoughMap = Nothing
                End If

                ' The value returned by Add is cast to N3DMap.Single and kept as the field, under
                ' a namespace with prefix bt.
                Me.m_RoughMap = CType(m_colMap.Add(New N3DMap.Single, New N3DXML.N3DNameSpace("bt", "N3Dv1.N3DBRDF.OrenNayar"), "Rough"), N3DMap.Single)
                m_RoughMap.Name = "Rough"
                m_RoughMap.Intensity = 1.0F
            Catch ex As System.Exception
                Throw New Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Base Clear runs first; Initialize then replaces the Rough map with a new instance.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Call Initialize()
            Catch ex As System.Exception
                Throw New Exception(ex)
            End Try
        End Sub
#End Region

#Region " Destructors "
        ''' <summary>
        ''' The map is disposed only when disposing is true, but the field is cleared on both paths.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (m_Disposed) Then
                If disposing Then
                    If Not m_RoughMap Is Nothing Then m_RoughMap.Dispose()
                End If

                Me.m_RoughMap = Nothing
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region

#Region " Propertydescriptions "
        ''' <summary>
        ''' Returns the current Rough map; a reference taken before Clear points at the map that
        ''' Clear disposed.
        ''' </summary>
        Public ReadOnly Property RoughMap() As N3DMap.Single
            Get
                RoughMap = Me.m_RoughMap
            End Get
        End Property
#End Region

#Region " Functions and Subs "
        ''' <summary>
        ''' Gray value built from an A term, an azimuth-weighted B' term and a D term, plus a second
        ''' R1a term, then clamped at zero.
        ''' </summary>
        Public Overrides Function BRDFD(ByRef r_RenderSession As RenderSession) As ColorF
            Dim diffuse As Single = 0.0F

            Dim Ti As Single
            Dim Tr As Single
            Dim Phii As Single
            Dim Phir As Single
            Dim N As Point3D
            Dim L As Point3D
            Dim V As Point3D

            With r_RenderSession
                N = .N
                V = .V
                L = .L
            End With

            ' Get_ThetaPhi supplies the angles Ti, Phii, Tr and Phir that the terms below use.
            Call Get_ThetaPhi(N, V, L, Ti, Phii, Tr, Phir)

            Dim sigma As Single = Me.m_RoughMap.Get_Value(r_RenderSession)

            Dim cosThetar As Single = N.DOT(L)
            ' N·L at or below zero returns black before any roughness work.
            If cosThetar <= 0.0F Then Return ColorF.Zero

            Dim A As Double
            Dim max_theta As Single = QuickMax(Ti, Tr)
            Dim min_theta As Single = QuickMin(Ti, Tr)

            ' With SQ(sigma) = 0.33 this gives A = 1 − 0.5·0.5 = 0.75.
            A = 1.0 - 0.5F * SQ(sigma) / (SQ(sigma) + 0.33)

            ' Cosine of the azimuth difference; its sign chooses the branch below and it weights
            ' the B' and D terms.
            Dim CPP As Double = Math.Cos(Phir - Phii)

            Dim B_dashnumer As Double
            Dim B_dashdenom As Double

            ' Both branches share the numerator and differ only in the angle factor; with
            ' SQ(sigma) = 0.09 the numerator is 0.45·0.09/0.18 = 0.225.
            If CPP > 0.0 Then
                'P Peak
                B_dashnumer = 0.45 * SQ(sigma) / (SQ(sigma) + 0.09)
                B_dashdenom = Math.Sin(max_theta)
            Else
                'P Skew
                B_dashnumer = 0.45 * SQ(sigma) / (SQ(sigma) + 0.09)
                ' 2·min_theta/π maps min_theta = π/2 to 1 before Cubed is applied.
                B_dashdenom = Math.Sin(max_theta) - Cubed(2.0F * min_theta / 3.14159265358979)
            End If

            ' B' is the product of numerator and angle factor, not their quotient.
            Dim B_dash As Double = B_dashnumer * B_dashdenom

            Dim C_numer As Double = SQ(sigma)
            Dim C_denom As Double = SQ(sigma) + 0.09
            ' With SQ(sigma) = 0.09, C = 0.125·0.09/0.18 = 0.0625.
            Dim C As Double = 0.125 * C_numer / C_denom

            ' D_numer is zero when either polar angle is zero.
            Dim D_numer As Double = ((4.0F * max_theta * min_theta) / SQ(3.14159265358979))

            Dim D As Double = C * SQ(D_numer)

            'Proportional to Cosine of Incidence Angle
            Dim R1 As Double = (cosThetar * (A + (CPP * B_dash * Math.Tan(min_theta)) _
                                      + ((1.0 - Math.Abs(CPP)) * D * Math.Tan((max_theta + min_theta) * 0.5F))))

            ' This second term scales with N·L and vanishes when sigma is zero.
            Dim R1a As Double = 0.17 * cosThetar * SQ(sigma) / (SQ(sigma) + 0.13) * (1.0 - CPP * SQ(2.0F * min_theta / 3.14159265358979))

            ' R1 weights B' by CPP and D by 1 − |CPP|, so D has no effect when the azimuths align
            ' or oppose, and counts most when they differ by about 90°.
            diffuse = CType((R1 + R1a), Single)

            ' A negative CPP makes the B' term negative and can push the sum below zero, so the
            ' result is clamped before it becomes a gray color.
            If diffuse < 0.0F Then diffuse = 0.0F
            Return New ColorF(diffuse)
        End Function

        ''' <summary>
        ''' Ignores the session and UV; each call returns a sample built from the zero vector and
        ''' 1.0.
        ''' </summary>
        Public Overrides Function BRDFDSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            Dim N As New Point3D(0.0F, 0.0F, 0.0F)
            Dim BSample As New SampleType(N, 1.0F)
            Return BSample
        End Function
#End Region

#Region " Schema "
        ''' <summary>
        ''' Registers versions 2.0, 1.1 and 1.0 in that order; 2.0 alone adds the node connection
        ''' and BaseNode schemas, and only 1.0 refers to the 1.0 maps schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            '[exml:name(N3Dv1.N3DBRDF.OrenNayar.v2.0.xsd),exml:namespace(N3Dv1.N3DBRDF.OrenNayar),exml:version(2.0)]
            Dim thisXSD As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v2.0.xsd", Nothing, 2.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v2.0.xsd", Nothing, 2.0F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.OrenNayar.v1.1.xsd),exml:version(1.1)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v1.1.xsd", Nothing, 1.1F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.OrenNayar.v1.0.xsd),exml:version(1.0)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v1.0.xsd", Nothing, 1.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0F, "bbd"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(thisXSD)
        End Sub
#End Region

    End Class
End Namespace
