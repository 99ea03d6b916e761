' Computes a Phong-style specular term for one light sample and registers the XML schemas this
' BRDF can be loaded from. The constructors and Clear set the glossy map's default intensity,
' which BRDFS later reads per shading point together with the session's normal, view and light
' vectors. BRDFS reflects the light direction about the normal and compares it with the view
' direction. It then looks the result up in a glossiness table and scales it by an optional
' "Specular" map. SetSchemas lists the newest schema version first, followed by the older ones.
Option Explicit On

Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DMap
Imports N3Dv1.N3DException

Namespace N3DBRDF
#Region "Phong"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public Class Phong
        Inherits BaseBRDFS

#Region "Constructors"
        Public Sub New()
            ' The module-wide setup runs before the instance defaults are applied, in both
            ' constructors.
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
            MyBase.New(v_ParentNameSpace)
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Sets the default glossiness to 0.45 and wraps any failure in the engine's own exception
        ''' type.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_GlossyMap.Intensity = 0.45
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Clear"
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' Running Initialize after MyBase.Clear means the 0.45 glossiness is what remains
                ' after a reset, whatever the base clears.
                Call Initialize()
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Dispose"

        ''' <summary>
        ''' There is nothing of its own to release, so only the base disposal runs before the flag
        ''' is set.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#End Region

#Region "BRDFS"
        Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF

            'rif. http://research.nvidia.com/publication/aproximating-phong-highlight

            Dim CosThetaIncidence As Single = 0.0
            With r_RenderSession
                Dim N As Point3D = .N
                Dim V As Point3D = .V
                Dim L As Point3D = .L

                ' The cosine between normal and light; a value of zero or less means the light is
                ' behind the surface and the result stays 0.
                Dim N_Dot_L As Single = N.X * L.X + N.Y * L.Y + N.Z * L.Z
                If N_Dot_L > 0 Then
                    Dim tmp As Single = N_Dot_L * 2.0
                    ' The dot product of the view vector with 2(N·L)N − L, the mirror of L about
                    ' N, which is a true reflection only when N is unit length. Example: N·L = 0.5
                    ' makes tmp = 1, so R = (N − L)·V.
                    Dim R As Single = (N.X * tmp - L.X) * V.X + (N.Y * tmp - L.Y) * V.Y + (N.Z * tmp - L.Z) * V.Z
                    If R > 0 Then
                        ' Capping R at 1 keeps the second table index, R*10000, within 0..10000.
                        If R > 1 Then R = 1

                        'Vis
                        Dim Map As N3DMap.Single = r_RenderSession.Maps("Specular")
                        ' The -1 is always overwritten by one of the two branches below.
                        Dim Vis As Single = -1
                        If Not Map Is Nothing Then
                            Vis = Map.Get_Value(r_RenderSession)
                        Else
                            ' With no "Specular" map attached, the highlight is left unscaled.
                            Vis = 1.0
                        End If

                        Dim specularCoefficent As Single = m_GlossyMap.Get_Value(r_RenderSession)
                        ' Glossiness is clamped to 0..1 and scaled to a 0..100 index. Example: the
                        ' default 0.45 with R = 0.8 reads the entry at (45, 8000) and multiplies
                        ' it by Vis.
                        CosThetaIncidence = N3DGlossyTable(Clamp(specularCoefficent, 0, 1) * 100, R * 10000) * Vis
                    End If
                End If
            End With
            ' The single value is passed to ColorF; it stays 0 whenever the light or the
            ' reflection faces away.
            Return New N3DColor.ColorF(CosThetaIncidence)
        End Function

        Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            ' Returns a zero direction with weight 1 whatever UV is passed.
            Return New SampleType(New Point3D(0, 0, 0), 1.0F)
        End Function

#End Region

#Region "Schemas"
        Public Overrides Sub SetSchemas(ByVal Schemas As Generic.List(Of N3DXML.N3DSchemaType))
            Dim sch As N3DXML.N3DSchemaType
            ' Version 2.0 is registered first and is the only one that also adds the BRDF
            ' connection and base-node schemas.
            sch = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", "Schemas/N3Dv1.N3DBRDF.Phong.v2.0.xsd", Nothing, 2.0!)
            sch.InnerSchemas = New Generic.List(Of N3DXML.N3DSchemaType)
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0!, "bb"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v2.0.xsd", Nothing, 2.0!, "bbs"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0!))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0!))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn")) 'serve per far gestire il valore del parametro del  nodo salvato come "link" come node della connection 
            Schemas.Add(sch)

            ' Version 1.1 uses 1.1 base schemas but the 2.0 maps schema.
            sch = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", "Schemas/N3Dv1.N3DBRDF.Phong.v1.1.xsd", Nothing, 1.1!)
            sch.InnerSchemas = New Generic.List(Of N3DXML.N3DSchemaType)
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1!, "bb"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1!, "bbs"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0!))
            Schemas.Add(sch)

            sch = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", "Schemas/N3Dv1.N3DBRDF.Phong.v1.0.xsd", Nothing, 1.0!)
            sch.InnerSchemas = New Generic.List(Of N3DXML.N3DSchemaType)
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0!, "bb"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0!, "bbs"))
            sch.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0!))
            Schemas.Add(sch)
        End Sub
#End Region
    End Class

#End Region


End Namespace
