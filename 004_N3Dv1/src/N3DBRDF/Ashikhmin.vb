' Implements an anisotropic specular BRDF driven by three single-value maps: the inherited glossy
' map, plus anisotropy and orientation maps that this class owns inside the inherited map
' collection. The constructors and Clear run Initialize to (re)create those two maps with default
' intensities. BRDFS samples the glossy map to get a power factor, builds a tangent frame from the
' orientation map and the instance's normal transform, and evaluates a lobe whose exponent differs
' along the two tangent axes. SetSchemas lists the XML schema versions this element can be read
' with.
Imports N3Dv1.N3DException
Imports N3Dv1.N3DVector
Imports System.Math
Imports N3DXML

Namespace N3DBRDF
Public Class Ashikhmin
    Inherits BaseBRDFS

    ''' <summary>
    ''' Orientation map, registered in m_colMap under the key "Orientation"; its value is scaled to
    ''' an angle that rotates the tangent frame around the normal in BRDFS.
    ''' </summary>
    Private m_OrientationMap As N3DMap.Single
    ''' <summary>
    ''' Anisotropy map, registered in m_colMap under the key "Anisotropy"; its value shrinks the
    ''' exponent along one tangent axis in BRDFS.
    ''' </summary>
    Private m_AnisotropyMap As N3DMap.Single

    Sub New()
        MyBase.New()

        ' Runs after MyBase.New because Initialize dereferences m_colMap and m_GlossyMap, which
        ' must already exist at that point.
        modNow3D.Initialize()
        Initialize()
    End Sub

    Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
        MyBase.New(v_ParentNameSpace)

        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            ' When Initialize runs again from Clear, the previous map is removed from the
            ' collection and disposed first, so a second map is never added under the same key.
            If m_AnisotropyMap IsNot Nothing Then
                Me.m_colMap.Remove("Anisotropy")
                m_AnisotropyMap.Dispose()
                m_AnisotropyMap = Nothing
            End If
            ' Add returns the map stored in the collection, so the field and m_colMap refer to the
            ' same object.
            m_AnisotropyMap = DirectCast(Me.m_colMap.Add(New N3DMap.Single(), New N3DXML.N3DNameSpace("bt", "N3Dv1.N3DBRDF.Ashikhmin"), "Anisotropy"), N3DMap.Single)
            m_AnisotropyMap.Name = "Anisotropy"
            ' Default anisotropy of 0.9 means the Bx-axis exponent starts at only 10% of the power
            ' factor.
            m_AnisotropyMap.Intensity = 0.9F

            If m_OrientationMap IsNot Nothing Then
                Me.m_colMap.Remove("Orientation")
                m_OrientationMap.Dispose()
                m_OrientationMap = Nothing
            End If
            m_OrientationMap = DirectCast(Me.m_colMap.Add(New N3DMap.Single(), New N3DXML.N3DNameSpace("bt", "N3Dv1.N3DBRDF.Ashikhmin"), "Orientation"), N3DMap.Single)
            m_OrientationMap.Name = "Orientation"
            ' Default orientation 0 puts the tangent frame at the 90 offset applied in BRDFS.
            m_OrientationMap.Intensity = 0.0F

            ' Overrides the glossy default for this BRDF; with 0.45 the power factor formula in
            ' BRDFS gives about 2^5.9, roughly 60.
            m_GlossyMap.Intensity = 0.45F
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            ' Must follow MyBase.Clear so the anisotropy and orientation maps and the glossy
            ' intensity are restored to their defaults.
            Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The owned maps are disposed only on an explicit dispose, but the references are dropped in
    ''' both cases; base disposal runs afterwards.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not (Me.m_Disposed) Then
            If (disposing) Then
                If Me.m_AnisotropyMap IsNot Nothing Then Me.m_AnisotropyMap.Dispose()
                If Me.m_OrientationMap IsNot Nothing Then Me.m_OrientationMap.Dispose()
            End If

            m_AnisotropyMap = Nothing
            m_OrientationMap = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Public ReadOnly Property AnisotropyMap() As N3DMap.Single
        Get
            Return m_AnisotropyMap
        End Get
    End Property

    Public ReadOnly Property OrientationMap() As N3DMap.Single
        Get
            Return m_OrientationMap
        End Get
    End Property

    Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
        'Metodo di Phong = PowerFactor
        Dim NdotL As Single 'l'angolo tra il raggio di luce e la normale del triangolo
        Dim NdotV As Single 'l'angolo tra il raggio di vista e la normale del triangolo
        Dim t_Half As Point3D
        Dim HdotL As Single
        Dim NdotH As Single
        Dim d As Single
        Dim s As Single
        Dim ss As Single
        Dim v_Glossy As Single
        Dim l_spex As Single
        Dim l_PowFac As Single
        Dim l_spow2 As Single
        Dim s_Color As Single
        Dim l_SinSqr As Single
        Dim t_Normal As Point3D
        Dim v_View As Point3D
        Dim t_Light As Point3D

        '**Initialize
        ss = 0.0F

        'Get texture value first; if the power factor is 0, then the BRDF is 0
        v_Glossy = m_GlossyMap.Get_Value(r_RenderSession)
        ' Maps the glossy value to an exponent of 2^(22·v − 4), since 100/4.5454… is 22: v = 0
        ' gives 0.0625, v = 0.5 gives 2^7 = 128, v = 1 gives 2^18.
        l_PowFac = CSng(2 ^ (v_Glossy * 100.0F / 4.545454545454546 - 4))
        ' A factor of exactly 0 skips all vector work and returns a null color.
        If l_PowFac = 0.0F Then Return N3DColor.ColorF.Null

        'Compute the half vector and the various dot-products that we need
        With r_RenderSession
            t_Normal = .N
            v_View = .V
            t_Light = .L
        End With

        ' H is the normalized half vector between light and view; every lobe term below is
        ' measured against it.
        t_Half = t_Light + v_View
        t_Half.Normalize()
        NdotL = t_Normal.DOT(t_Light)
        NdotV = t_Normal.DOT(v_View)
        NdotH = t_Normal.DOT(t_Half)
        HdotL = t_Light.DOT(t_Half)
        d = v_View.DOT(t_Half)

        'Compute the specular intensity
        s = 25.132742F * HdotL * (NdotV + NdotL - NdotV * NdotL)
        ' The s computed just above equals 8π·(H·L)·(N·V + N·L − N·V·N·L) and becomes the divisor
        ' of the result; N·H seeds the lobe base.
        s_Color = NdotH
        ' 1 − (N·H)^2 is the squared sine between H and N, the denominator of the anisotropic
        ' exponent.
        l_SinSqr = 1.0F - NdotH * NdotH

        ' The lobe is evaluated only when H lies on the normal's side and s is large enough to
        ' divide by; otherwise the result stays 0.
        If s_Color > 0.0F And Abs(s) > 0.000001 Then
            Dim v_Bx As Point3D
            Dim v_By As Point3D
            Dim Orientation As Single
            Dim t_OrigNormal As Point3D
            Dim s_TmpBn As Single
            Dim s_TmpBv As Single
            Dim l_Exponent As Single
            Dim l_Norm As Single

            With r_RenderSession.Instance

                ' The tangent axis is built from the untransformed normal and then carried into
                ' render space by the instance's normal matrix.
                t_OrigNormal = .Get_OriginNormal(t_Normal)
                '******************
                ' Uses the formulas from the reference
                ' N = Normal
                ' U,V = Tangent space axes
                '******************

                'Get the tangent space axes, properly oriented
                Orientation = (m_OrientationMap.Get_Value(r_RenderSession) * 360.0F) + 90.0F
                ' Map value times 360 plus 90, wrapped: 0.25 gives 180, 0.75 gives 360, which
                ' wraps to 0.
                Orientation = Orientation Mod 360.0F
                v_Bx = Point3D.Get_UVector(t_OrigNormal, Orientation)
                v_Bx = .NormalTransformMatrix.VertexMultiply(v_Bx)
                v_Bx.Normalize()
                ' By is formed from the shading normal and Bx with Point3D's product operator,
                ' completing the frame used for the two exponents.
                v_By = t_Normal * v_Bx

            End With

            ' Along Bx the exponent is reduced by the anisotropy value (anisotropy 0.9 and power
            ' 60 give 6); along By it is the full power factor.
            l_spex = (1.0F - m_AnisotropyMap.Get_Value(r_RenderSession)) * l_PowFac
            l_spow2 = 1.0F * l_PowFac

            'Compute  Phong specular lobe
            s_TmpBn = t_Half.DOT(v_By)
            s_TmpBv = t_Half.DOT(v_Bx)
            ' Weights the squared components of H on each tangent axis by that axis's exponent.
            l_Exponent = l_spow2 * (s_TmpBn * s_TmpBn) + l_spex * (s_TmpBv * s_TmpBv)

            ' This check allows the program to avoid the pow() when the
            ' divisor is almost 0
            If Abs(l_SinSqr) > 0.000001 Then
                ' The lobe is (N·H)^(exponent / sin²); when H is almost on N the denominator is
                ' near 0, so the lobe is taken as 1 instead.
                s_Color = CSng(s_Color ^ (l_Exponent / l_SinSqr))
            Else
                s_Color = 1.0F
            End If

            If s_Color > 0.000001 Then
                ' Normalization grows with both exponents: exponents 6 and 60 give √(7·61), about
                ' 20.7.
                l_Norm = CSng(Sqrt((l_spex + 1.0F) * (l_spow2 + 1.0F)))
                ' Evaluates as (l_Norm / s) · s_Color.
                ss = l_Norm / s * s_Color
            End If
        End If
        ' ss is still 0 when any guard above failed, so those cases return a zero-valued color.
        Return New N3DColor.ColorF(ss)
    End Function

    Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
        Dim l_ZERO As New Point3D(0.0F, 0.0F, 0.0F)

        ' Returns a zero vector with weight 1, whatever UV is.
        Return New SampleType(l_ZERO, 1.0F)
    End Function

    ''' <summary>
    ''' Registers the v2.0, v1.1 and v1.0 schemas, in that order, each with the inner schemas of its
    ''' generation; only v2.0 adds the connection and base-node schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DSchemaType))
        Dim Schema As N3DSchemaType

        Schema = New N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v2.0.xsd", Nothing, 2.0F, "")
        Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0F, "bb"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v2.0.xsd", Nothing, 2.0F, "bbs"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
        Schemas.Add(Schema)

        Schema = New N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1F, "")
        Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1F, "bb"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1F, "bbs"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
        Schemas.Add(Schema)

        Schema = New N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v1.0.xsd", Nothing, 1.0F, "")
        Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0F, "bb"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0F, "bbs"))
        Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(Schema)
    End Sub

End Class
End Namespace
