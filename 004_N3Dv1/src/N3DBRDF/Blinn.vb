' Evaluates and importance-samples a Blinn-style glossy specular BRDF. Both BRDFS and BRDFSSample
' read the glossy map through the render session and turn that value into a lobe exponent with the
' same formula, 2^(value·22 − 4), so evaluation and sampling work on the same lobe. BRDFS takes
' the normal, view and light vectors from the session, while BRDFSSample reflects the session's wo
' about a sampled half vector. Construction and Clear both restore the glossy map intensity and
' the stored index of refraction. SetSchemas registers the XML schema descriptors this element
' supports.
Option Strict On
Option Explicit On

Imports N3Dv1.N3DException
Imports N3Dv1.N3DColor

Namespace N3DBRDF
    Public Class Blinn : Inherits BaseBRDFS
#Region " Declares "
        ''' <summary>
        ''' Index of refraction, set to 1.55 by Initialize each time the object is constructed or
        ''' cleared.
        ''' </summary>
        Private m_IOR As Single

        Private m_wo As Point3D
#End Region

#Region " Constructors "
        ''' <summary>
        ''' Runs module setup first, then resets this BRDF to its defaults through Initialize.
        ''' </summary>
        Public Sub New()
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Passes the parent XML namespace to the base constructor, then does the same setup as the
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
            MyBase.New(v_ParentNameSpace)

            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Clears base state, then writes this class's defaults: glossy intensity 0.45 and IOR
        ''' 1.55. Any failure is rethrown wrapped in a new Exception built from the caught one.
        ''' </summary>
        Private Sub Initialize()
            Try
                MyBase.Clear()

                m_GlossyMap.Intensity = 0.45F

                m_IOR = 1.55F
            Catch ex As System.Exception
                Throw New Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' MyBase.Clear runs here and again inside Initialize, so the defaults are always written
        ''' after the base state is reset.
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
        ''' Holds nothing of its own to release; it forwards to the base Dispose and then marks the
        ''' object disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (m_Disposed) Then
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region

#Region " Propertydescriptions "
#End Region

#Region " Functions and Subs "
        Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF
            Dim BRDFappr As Single = 0.0F
            Dim Fr As Single = 1.0F
            Dim FS As Single
            Dim Rspecn As Double
            Dim h As Point3D
            Dim L As Point3D
            Dim wi As Point3D
            Dim wo As Point3D
            Dim gloss As Single
            Dim NdotWi As Single
            Dim NdotH As Single
            Dim NdotWo As Single
            Dim WiDotH As Single
            Dim i_result As Single
            Dim i_n As Single

            With r_RenderSession
                wo = .N
                wi = .V
                L = .L
            End With

            ' Half vector between light and view; it must be normalized so that N·h is a cosine
            ' that can be raised to the lobe exponent.
            h = L + wi
            h.Normalize()

            ' Despite the names, wo holds the normal and wi the view, so NdotWo is N·L, NdotWi is
            ' N·V and WiDotH is L·h; because h bisects L and V, L·h also equals V·h.
            NdotWo = wo.DOT(L)
            NdotH = wo.DOT(h)
            NdotWi = wo.DOT(wi)

            WiDotH = L.DOT(h)
            i_n = WiDotH
            i_result = NdotH
            ' A half vector at or below the surface gets no specular response.
            If i_result <= 0 Then Return ColorF.Zero

            gloss = m_GlossyMap.Get_Value(r_RenderSession)
            ' value·100/4.5454… equals value·22, so a map value of 0.45 gives 2^5.9 ≈ 59.7, 0
            ' gives 0.0625 and 1 gives 2^18 = 262144.
            gloss = CSng(2 ^ (gloss * 100.0F / 4.545454545454546 - 4.0F))
            ' Normalized lobe (n + 2)/(2π)·(N·h)^n; with n ≈ 59.7 and N·h = 1 it is about
            ' 61.7/6.283 ≈ 9.82, and it narrows as n grows.
            Rspecn = (gloss + 2.0F) / 6.28318530717958 * Math.Pow(Math.Abs(i_result), gloss)
            ' Shadowing and masking factor capped by QuickMin with 1; when L·h is zero the
            ' division is skipped and FS stays 1.
            If i_n <> 0 Then
                FS = QuickMin(1.0F, QuickMin(2.0F * NdotH * NdotWi / i_n, 2.0F * NdotH * NdotWo / i_n))
            Else
                FS = 1.0F
            End If

            ' Fr stays 1, so no Fresnel falloff enters the result. A light or view exactly on the
            ' horizon returns zero.
            If NdotWi <> 0.0F AndAlso NdotWo <> 0.0F Then
                ' Divided by 4·(N·L)·(N·V) as in microfacet models; the result is a single gray
                ' value.
                BRDFappr = CSng(Rspecn * Fr * FS / (4.0F * NdotWo * NdotWi))
            Else
                BRDFappr = 0.0F
            End If

            Return New ColorF(BRDFappr)
        End Function

        ''' <summary>
        ''' Builds a half vector from UV and the glossy exponent, reflects the session's wo about
        ''' it, and returns that direction with its PDF.
        ''' </summary>
        Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            Dim BSample As New SampleType

            Dim gloss As Single = m_GlossyMap.Get_Value(r_RenderSession)
            gloss = CSng(2 ^ (gloss * 100.0F / 4.545454545454546 - 4.0F))

            ' UV.Y picks the azimuth as a fraction of 2π.
            Dim BTheta As Single = 6.2831855F * UV.Y

            ' Cosine-power sampling: with n = 1 and UV.X = 0.5 this gives cosθ ≈ 0.707, and UV.X =
            ' 1 gives cosθ = 1 for any exponent.
            Dim CosTheta As Single = CSng(UV.X ^ (1.0F / (gloss + 1.0F)))

            ' Clamped at zero so rounding cannot hand Sqrt a negative value and produce NaN.
            Dim SinTheta As Single = CSng(Math.Sqrt(QuickMax(0.0F, 1.0F - (CosTheta * CosTheta))))

            Dim N As Point3D = Point3D.BuildBySphericalDirection(SinTheta, CosTheta, BTheta)

            Dim M As Point3D

            M = r_RenderSession.wo

            Dim DOT As Single = M.DOT(N)

            ' Flips the half vector onto wo's side so the DOT used for the reflection and the PDF
            ' is not negative.
            If DOT < 0.0F Then
                N.Invert()
                DOT = M.DOT(N)
            End If

            ' 2(wo·h)h − wo mirrors wo about h; the next line inverts that mirrored direction.
            BSample.Sample = 2.0F * DOT * N - M
            BSample.Sample.Invert()

            ' After the inversion, a direction on the same side of z = 0 as wo is rejected with
            ' PDF 0.
            If (BSample.Sample.Z * M.Z) > 0.0F Then
                BSample.PDF = 0.0F
                Return BSample
            End If

            If DOT <> 0.0F Then
                Dim theta As Single = Math.Abs(N.Z)

                ' Half-vector density (n + 1)·|h.z|^n/(2π), turned into a density of the reflected
                ' direction by dividing by 4·(wo·h).
                Dim phong As Single = CType(((gloss + 1.0F) * (theta ^ gloss) / 6.28318530717958), Single)
                BSample.PDF = phong / (4.0F * DOT)
            Else
                ' With wo perpendicular to h, PDF 1 is returned instead of dividing by zero.
                BSample.PDF = 1.0F
            End If

            Return BSample
        End Function
#End Region

#Region " Schema "
        ''' <summary>
        ''' Adds three descriptors, newest first (2.0, 1.1, 1.0), each with the inner schemas it
        ''' depends on; only 2.0 also lists the node connection and BaseNode schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            '[exml:name(N3Dv1.N3DBRDF.Blinn.v2.0.xsd),exml:namespace(N3Dv1.N3DBRDF.Blinn),exml:version(2.0)]
            Dim thisXSD As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v2.0.xsd", Nothing, 2.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v2.0.xsd", Nothing, 2.0F, "bbs"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.Blinn.v1.1.xsd),exml:version(1.1)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.1.xsd", Nothing, 1.1F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1F, "bbs"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
            Schemas.Add(thisXSD)

            '[exml:name(N3Dv1.N3DBRDF.Blinn.v1.0.xsd),exml:version(1.0)]
            thisXSD = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.0.xsd", Nothing, 1.0F, "")
            thisXSD.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0F, "bb"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0F, "bbs"))
            thisXSD.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(thisXSD)
        End Sub
#End Region

    End Class
End Namespace
