' Builds a surface material that shades a point from a set of named maps and two linked BRDF
' nodes, one diffuse and one specular. Initialize adds every map to the base map collection with
' default intensities and registers two input connections. When a BRDF node is linked through one
' of these connections, the onLinked handlers copy that node into m_BRDFD or m_BRDFS. The scanline
' methods bump the session normal, sum the per-light BRDF terms, and add ambient, reflection and
' light-map colours. These are weighted by the diffuse, specular and opacity factors from
' UseEnergyPreserving, while ray-traced shading is handed to the scene's engine and the ReadWrite
' region declares the XML schemas and the energy-preserving attribute.
Imports N3Dv1.N3DColor

Namespace N3DMaterial

Public Class Surface
    Inherits BaseMaterial

#Region "Strutture x Rendering"
    ''' <summary>
    ''' Holds a local frame around a normal, a grid size and a sample buffer for BRDF sampling;
    ''' nothing in this class creates one.
    ''' </summary>
    Public Structure RTBrdfSamples 'cosa mi servira' ?
        Public ux, uy, uz As Point3D
        Public nt, np As Integer

        Public N As Point3D
        Public Samples As N3DBRDF.SampleType()
        Public SampleNumber As Integer

        ''' <summary>
        ''' Example: v_SampleNumber = 100 gives nt = CInt(sqrt(100/π) + 0.5) = CInt(6.14) = 6 and np
        ''' = CInt(π·6 + 0.5) = CInt(19.35) = 19. The nt × np grid (114 cells) therefore only
        ''' approximates SampleNumber, while Samples is sized to exactly SampleNumber entries.
        ''' </summary>
        Public Sub New(ByVal v_SampleNumber As Integer, ByRef v_N As Point3D)
            nt = CInt(Math.Sqrt(v_SampleNumber / Math.PI) + 0.5)
            np = CInt(Math.PI * nt + 0.5)

            uz.X = v_N.X
            uz.Y = v_N.Y
            uz.Z = v_N.Z

            ' uy starts as zero and receives a unit axis only on a branch below. Each branch picks
            ' an axis along which the normal is small, so the vector built from uy and uz has a
            ' usable length.
            uy.X = 0.0
            uy.Y = 0.0
            uy.Z = 0.0

            ' For a unit normal, at least one component has magnitude at most about 0.577, so one
            ' of the three branches is taken. If none is taken, uy stays zero.
            If uz.X < 0.6 And uz.X > -0.6 Then
                uy.X = 1.0
            ElseIf uz.Y < 0.6 And uz.Y > -0.6 Then
                uy.Y = 1.0
            ElseIf uz.Z < 0.6 And uz.Z > -0.6 Then
                uy.Z = 1.0
            End If

            ' ux is built from uy and uz and normalized, then uy is rebuilt from uz and ux, which
            ' gives the frame (ux, uy, uz) with uz equal to the normal.
            ux = uy * uz
            ux.Normalize()
            uy = uz * ux

            N = v_N
            SampleNumber = v_SampleNumber
            ReDim Samples(v_SampleNumber - 1)
        End Sub
    End Structure
#End Region

    ''' <summary>
    ''' Each map field is also stored in m_colMap under a fixed key ("Bump", "Specular", "Diffuse",
    ''' "Light", "IOR", "Ambient", "Reflect", "SpecularColor"). The field and the collection entry
    ''' must be replaced together, as Initialize does.
    ''' </summary>
    Protected m_BumpMap As N3DMap.Bump

    Protected m_DiffuseMap As N3DMap.Single
    Protected m_SpecularMap As N3DMap.Single

    Protected m_LightMap As N3DMap.Color

    Protected m_IORMap As N3DMap.Single

    Protected m_AmbientMap As N3DMap.Color
    Protected m_ReflectMap As N3DMap.Color

    Protected m_SpecularColorMap As N3DMap.Color

    ''' <summary>
    ''' These fields are written only by the onLinked handlers, not by the BRDFD/BRDFS property
    ''' setters. When one is Nothing, Get_SurfaceBRDF contributes zero for that term.
    ''' </summary>
    Protected m_BRDFD As N3DBRDF.BaseBRDFD
    Protected m_BRDFS As N3DBRDF.BaseBRDFS

    ''' <summary>
    ''' WithEvents lets the onLinked handlers below follow whichever connection object is currently
    ''' assigned, including the new ones Initialize creates.
    ''' </summary>
    Private WithEvents m_ConnBRDFD As N3DNode.N3DConnection.BaseBRDFD
    Private WithEvents m_ConnBRDFS As N3DNode.N3DConnection.BaseBRDFS

    ''' <summary>
    ''' Chooses how UseEnergyPreserving derives the diffuse, specular and opacity factors.
    ''' Initialize sets it to None, and ReadAttributes may overwrite it from XML.
    ''' </summary>
    Protected m_EnergyPreserving As EnergyPreservingEnum

    ''' <summary>
    ''' Initialize runs after MyBase.New because it uses m_colMap and m_colInConnection, which are
    ''' not declared in this class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' Resets the material to its defaults. For each map, any existing instance is removed from
    ''' m_colMap by key and disposed before a new one is added, so a repeated call through Clear
    ''' leaves one entry per key. Any failure is rethrown wrapped in N3DException.Exception.
    ''' </summary>
    Private Sub Initialize()

        Try
            m_Name = "Surface"

            m_EnergyPreserving = EnergyPreservingEnum.None

            If Not m_BumpMap Is Nothing Then
                m_colMap.Remove("Bump")

                m_BumpMap.Dispose()
                m_BumpMap = Nothing
            End If

            m_BumpMap = m_colMap.Add(New N3DMap.Bump, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Bump")
            m_BumpMap.Intensity = 1.0

            If Not m_SpecularMap Is Nothing Then
                m_colMap.Remove("Specular")

                m_SpecularMap.Dispose()
                m_SpecularMap = Nothing
            End If

            m_SpecularMap = m_colMap.Add(New N3DMap.Single, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Specular")
            m_SpecularMap.Name = "Specular"
            m_SpecularMap.Intensity = 1.0

            If Not m_DiffuseMap Is Nothing Then
                m_colMap.Remove("Diffuse")

                m_DiffuseMap.Dispose()
                m_DiffuseMap = Nothing
            End If

            m_DiffuseMap = m_colMap.Add(New N3DMap.Single, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Diffuse")
            m_DiffuseMap.Name = "Diffuse"
            m_DiffuseMap.Intensity = 1.0

            If Not m_LightMap Is Nothing Then
                m_colMap.Remove("Light")

                m_LightMap.Dispose()
                m_LightMap = Nothing
            End If

            m_LightMap = m_colMap.Add(New N3DMap.Color, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Light")
            ' Light, Ambient and Reflect start at intensity 0, so by default they add nothing to
            ' the shaded colour until a caller raises them.
            m_LightMap.Intensity = 0.0

            If Not m_IORMap Is Nothing Then
                m_colMap.Remove("IOR")

                m_IORMap.Dispose()
                m_IORMap = Nothing
            End If

            m_IORMap = m_colMap.Add(New N3DMap.Single, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "IOR")
            m_IORMap.Name = "IOR"
            ' The IOR map defaults to 1.55. Get_SurfaceScanLineTransparent reads this value when
            ' refracting the environment lookup.
            m_IORMap.Intensity = 1.55

            If Not m_AmbientMap Is Nothing Then
                m_colMap.Remove("Ambient")

                m_AmbientMap.Dispose()
                m_AmbientMap = Nothing
            End If

            m_AmbientMap = m_colMap.Add(New N3DMap.Color, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Ambient")
            m_AmbientMap.Intensity = 0.0

            If Not m_ReflectMap Is Nothing Then
                m_colMap.Remove("Reflect")

                m_ReflectMap.Dispose()
                m_ReflectMap = Nothing
            End If

            m_ReflectMap = m_colMap.Add(New N3DMap.Color, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "Reflect")
            m_ReflectMap.Intensity = 0.0
            m_ReflectMap.NodeValue = ColorF.Zero

            If Not m_SpecularColorMap Is Nothing Then
                m_colMap.Remove("SpecularColor")

                m_SpecularColorMap.Dispose()
                m_SpecularColorMap = Nothing
            End If

            m_SpecularColorMap = m_colMap.Add(New N3DMap.Color, New N3DXML.N3DNameSpace("su", "N3Dv1.N3DMaterial.Surface"), "SpecularColor")
            m_SpecularColorMap.Intensity = 1.0
            m_SpecularColorMap.NodeValue = ColorF.One

            ' Both input connections are removed and recreated on every call. Assigning the
            ' WithEvents field moves the onLinked handler onto the new object, so any previous
            ' BRDF link is not carried over.
            m_colInConnection.Remove("BRDFD")
            m_ConnBRDFD = New N3DNode.N3DConnection.BaseBRDFD(Me)
            m_colInConnection.Add(CType(m_ConnBRDFD, N3DNode.N3DConnection.BaseConnection), "BRDFD", False)

            m_colInConnection.Remove("BRDFS")
            m_ConnBRDFS = New N3DNode.N3DConnection.BaseBRDFS(Me)
            m_colInConnection.Add(CType(m_ConnBRDFS, N3DNode.N3DConnection.BaseConnection), "BRDFS", False)

            ' The BRDF fields are cleared rather than set to Nothing, so they keep pointing at
            ' their nodes after a reset.
            If Not m_BRDFD Is Nothing Then m_BRDFD.Clear()
            If Not m_BRDFS Is Nothing Then m_BRDFS.Clear()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Base state is cleared first, and Initialize then rebuilds the maps and connections on top of
    ''' it.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Managed members, including the linked BRDF nodes, are disposed only when disposing is True.
    ''' The references are dropped in either case, and m_Disposed is set only after the base class
    ''' has disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If Not m_BRDFS Is Nothing Then m_BRDFS.Dispose()
                If Not m_BRDFD Is Nothing Then m_BRDFD.Dispose()

                If Not m_BumpMap Is Nothing Then m_BumpMap.Dispose()

                If Not m_SpecularMap Is Nothing Then m_SpecularMap.Dispose()
                If Not m_DiffuseMap Is Nothing Then m_DiffuseMap.Dispose()

                If Not m_LightMap Is Nothing Then m_LightMap.Dispose()

                If Not m_IORMap Is Nothing Then m_IORMap.Dispose()

                If Not m_AmbientMap Is Nothing Then m_AmbientMap.Dispose()
                If Not m_ReflectMap Is Nothing Then m_ReflectMap.Dispose()

                If Not m_SpecularColorMap Is Nothing Then m_SpecularColorMap.Dispose()
            End If

            m_BRDFS = Nothing
            m_BRDFD = Nothing

            m_BumpMap = Nothing

            m_SpecularMap = Nothing
            m_DiffuseMap = Nothing

            m_LightMap = Nothing

            m_IORMap = Nothing

            m_AmbientMap = Nothing
            m_ReflectMap = Nothing

            m_SpecularColorMap = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Public ReadOnly Property BumpMap() As N3DMap.Bump
        Get
            Return m_BumpMap
        End Get
    End Property

    Public ReadOnly Property SpecularMap() As N3DMap.Single
        Get
            Return m_SpecularMap
        End Get
    End Property

    Public ReadOnly Property DiffuseMap() As N3DMap.Single
        Get
            Return m_DiffuseMap
        End Get
    End Property

    Public ReadOnly Property LightMap() As N3DMap.Color
        Get
            Return m_LightMap
        End Get
    End Property

    Public ReadOnly Property AmbientMap() As N3DMap.Color
        Get
            Return m_AmbientMap
        End Get
    End Property

    Public ReadOnly Property ReflectMap() As N3DMap.Color
        Get
            Return m_ReflectMap
        End Get
    End Property

    Public ReadOnly Property SpecularColorMap() As N3DMap.Color
        Get
            Return m_SpecularColorMap
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the field set by m_ConnBRDFS_onLinked. The setter only links or unlinks
    ''' the input connection, and the field follows through that handler. A non-null Value must
    ''' expose an out connection keyed "BRDFS" of the BRDFS connection type.
    ''' </summary>
    Public Property BRDFS() As N3DBRDF.BaseBRDFS
        Get
            BRDFS = m_BRDFS
        End Get
        Set(ByVal Value As N3DBRDF.BaseBRDFS)

            If Value Is Nothing Then
                m_ConnBRDFS.LinkedConnection = Nothing
            Else
                m_ConnBRDFS.LinkedConnection = CType(Value.OutConnections.Item("BRDFS"), N3DNode.N3DConnection.BaseBRDFS)
            End If

        End Set
    End Property

    ''' <summary>
    ''' This property works like BRDFS: the setter links m_ConnBRDFD to Value's out connection keyed
    ''' "BRDFD", and m_BRDFD changes only through m_ConnBRDFD_onLinked.
    ''' </summary>
    Public Property BRDFD() As N3DBRDF.BaseBRDFD
        Get
            BRDFD = m_BRDFD
        End Get
        Set(ByVal Value As N3DBRDF.BaseBRDFD)
            If Value Is Nothing Then
                m_ConnBRDFD.LinkedConnection = Nothing
            Else
                m_ConnBRDFD.LinkedConnection = CType(Value.OutConnections.Item("BRDFD"), N3DNode.N3DConnection.BaseBRDFD)
            End If
        End Set
    End Property

    Public ReadOnly Property IORMap() As N3DMap.Single
        Get
            IORMap = m_IORMap
        End Get
    End Property

    ''' <summary>
    ''' Conductor normalizes the diffuse, specular and transparency intensities together. Dielectric
    ''' normalizes the evaluated specular value instead of its intensity. None uses the raw map
    ''' values.
    ''' </summary>
    Public Enum EnergyPreservingEnum
        None
        Conductor
        Dielectric
    End Enum

    Public Property EnergyPreserving() As EnergyPreservingEnum
        Get
            Return m_EnergyPreserving
        End Get
        Set(ByVal Value As EnergyPreservingEnum)
            m_EnergyPreserving = Value
        End Set
    End Property

    ''' <summary>
    ''' Shades one scanline sample. Its parts are the bumped normal, the per-light diffuse and
    ''' specular sums, an ambient lookup along -N and a reflection lookup along the reflected view.
    ''' These are combined as Color·Diffuse·(lightsD + ambient) + Specular·SpecularColor·(lightsS +
    ''' reflect) + lightmap. The session is changed in place: N stays bumped and NOld keeps the
    ''' unbumped normal.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light) As ColorF
        Dim AmbientLights As ColorF = ColorF.Zero
        Dim diffuseLight As ColorF, specularLight As ColorF = ColorF.Zero

        Dim Diffuse As Single
        Dim Specular As Single
        Dim Transparency As ColorF = ColorF.Null

        Dim ltmpV As Point3D

        Dim ltmpD, ltmpS As ColorF
        Dim ltmpR As ColorF
        Dim Result As ColorF

        Dim ltmpColorValue As ColorF

        ' NOld is captured after normalizing but before bumping, so later code can read both the
        ' geometric normal and the perturbed one.
        r_RenderSession.N.Normalize()
        r_RenderSession.NOld = r_RenderSession.N

        'APPLICO TUTTA LA MAPPATURA SU N

        If m_BumpMap.Intensity > 0 Then
            ' The bump offset is applied only when its intensity is positive and an input is
            ' linked. Adding the offset and renormalizing keeps N a unit vector for the BRDF and
            ' reflection steps.
            If Not m_BumpMap.InConnectionLinked Is Nothing Then
                Dim ltmpNB As Point3D
                ltmpNB = m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += ltmpNB
                r_RenderSession.N.Normalize()
            End If
        End If

        ltmpColorValue = m_ColorMap.Get_Value(r_RenderSession)

        ' The diffuse light sum is accumulated into AmbientLights, so that variable holds lit
        ' diffuse colour, and the ambient map value is added to it afterwards.
        If arLights.Length > 0 Then
            Call Get_SurfaceLights(r_RenderSession, arLights, AmbientLights, specularLight)
        Else
            AmbientLights = ColorF.Zero
            specularLight = ColorF.Zero
        End If

        ' V is saved and replaced with -N so the ambient map is sampled along the inverted normal.
        ' It is restored right after, so the reflection below is computed from the original view
        ' vector.
        ltmpV = r_RenderSession.V
        r_RenderSession.V = -r_RenderSession.N

        ltmpD = m_AmbientMap.Get_Value(r_RenderSession)

        r_RenderSession.V = ltmpV

        AmbientLights += ltmpD

        ' The reflection map is sampled along V reflected about the bumped normal. V is then
        ' restored, because the later map lookups and the caller expect the original view vector.
        r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)

        'COLORE DELLA RIFLESSIONE
        ltmpR = m_ReflectMap.Get_Value(r_RenderSession)

        r_RenderSession.V = ltmpV

        'SOMMO AL COLORE SPECULARE IL COLORE DEL RIFLESSO
        specularLight += ltmpR

        ' Only the diffuse and specular factors are used here; the opacity returned in
        ' Transparency has no effect on this opaque path.
        UseEnergyPreserving(r_RenderSession, Diffuse, Specular, Transparency)

        AmbientLights *= Diffuse

        ltmpS = m_SpecularColorMap.Get_Value(r_RenderSession)
        specularLight *= ltmpS

        specularLight *= Specular

        ' The base colour scales only the diffuse and ambient part. The specular part is tinted by
        ' the specular colour map instead, and the light map is added without any scaling.
        AmbientLights *= ltmpColorValue

        diffuseLight = m_LightMap.Get_Value(r_RenderSession)

        Result = AmbientLights + specularLight + diffuseLight

        Return Result

    End Function

    ''' <summary>
    ''' Sums the diffuse and specular BRDF responses of every light, each multiplied by that light's
    ''' colour. Lights whose colour fails CheckPositiveNoZero are skipped entirely. An empty array
    ''' leaves both outputs at zero.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light, ByRef DColor As ColorF, ByRef SColor As ColorF)
        Dim ltmpD As ColorF = ColorF.Zero, ltmpS As ColorF = ColorF.Zero
        Dim ltmpColorLight As ColorF

        DColor = ColorF.Zero
        SColor = ColorF.Zero

        Dim c As Integer
        For c = 0 To arLights.Length - 1
            ltmpColorLight = arLights(c).Get_SurfaceLight(r_RenderSession)

            If ltmpColorLight.CheckPositiveNoZero = True Then

                ' The BRDF is evaluated inside the loop, after that light's Get_SurfaceLight call,
                ' so it reads the session as that call left it for the current light.
                Call Get_SurfaceBRDF(r_RenderSession, ltmpD, ltmpS)

                ltmpD *= ltmpColorLight
                ltmpS *= ltmpColorLight

                DColor += ltmpD
                SColor += ltmpS
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing BRDF yields a zero colour for its term instead of an error, so a surface with no
    ''' BRDFs linked is lit only by its ambient, reflection and light maps.
    ''' </summary>
    Private Sub Get_SurfaceBRDF(ByRef r_RenderSession As RenderSession, ByRef D As ColorF, ByRef S As ColorF)
        If Not m_BRDFD Is Nothing Then
            D = m_BRDFD.BRDF(r_RenderSession)
        Else
            D.set_Values(0.0)
        End If

        If Not m_BRDFS Is Nothing Then
            S = m_BRDFS.BRDF(r_RenderSession)
        Else
            S.set_Values(0.0)
        End If
    End Sub

    ''' <summary>
    ''' This follows the same steps as Get_SurfaceScanLine, but uses the opacity from
    ''' UseEnergyPreserving to blend the lit base colour with BackGround. The specular and light-map
    ''' terms are added on top of the blend, unaffected by opacity. BackGround is ByRef and may be
    ''' replaced by an environment lookup.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As ColorF, ByRef arLights() As N3DInstance.Light) As ColorF
        Dim AmbientLights As ColorF = ColorF.Zero
        Dim diffuseLight As ColorF, specularLight As ColorF = ColorF.Zero

        Dim Diffuse As Single
        Dim Specular As Single

        Dim ltmpV As Point3D

        Dim ltmpD, ltmpS As ColorF
        Dim ltmpR As ColorF
        Dim Result As ColorF

        Dim ltmpColorValue As ColorF

        r_RenderSession.N.Normalize()
        r_RenderSession.NOld = r_RenderSession.N

        'APPLICO TUTTA LA MAPPATURA SU N

        If m_BumpMap.Intensity > 0 Then
            If Not m_BumpMap.InConnectionLinked Is Nothing Then
                Dim ltmpNB As Point3D
                ltmpNB = m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += ltmpNB
                r_RenderSession.N.Normalize()
            End If
        End If

        ltmpColorValue = m_ColorMap.Get_Value(r_RenderSession)

        If arLights.Length > 0 Then
            Call Get_SurfaceLights(r_RenderSession, arLights, AmbientLights, specularLight)
        Else
            AmbientLights = ColorF.Zero
            specularLight = ColorF.Zero
        End If

        ltmpV = r_RenderSession.V
        r_RenderSession.V = -r_RenderSession.N

        ltmpD = m_AmbientMap.Get_Value(r_RenderSession)

        r_RenderSession.V = ltmpV

        AmbientLights += ltmpD

        r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)

        'COLORE DELLA RIFLESSIONE
        ltmpR = m_ReflectMap.Get_Value(r_RenderSession)

        r_RenderSession.V = ltmpV

        'SOMMO AL COLORE SPECULARE IL COLORE DEL RIFLESSO
        specularLight += ltmpR

        Dim lObjectOpacity As ColorF = ColorF.Null
        UseEnergyPreserving(r_RenderSession, Diffuse, Specular, lObjectOpacity)

        AmbientLights *= Diffuse

        ltmpS = m_SpecularColorMap.Get_Value(r_RenderSession)
        specularLight *= ltmpS

        specularLight *= Specular

        diffuseLight = m_LightMap.Get_Value(r_RenderSession)

        ' The environment is resampled only when the scene's environment map has a linked input
        ' and ZValue equals exactly the constant -1.6947395E+38. In every other case the caller's
        ' BackGround is used as passed.
        If Not r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing And ZValue = -1.6947395E+38! Then
            Dim ltmpRay As Ray
            ' Ray.Refraction receives the constant 1.0003 and this material's IOR map value. Its
            ' result drives a cloned session, so the refracted ray and direction do not leak into
            ' r_RenderSession.
            ltmpRay = Ray.Refraction(r_RenderSession, False, 1.0003, m_IORMap.Get_Value(r_RenderSession))

            Dim lRenderSession As RenderSession
            lRenderSession = r_RenderSession.Clone
            lRenderSession.Ray = ltmpRay
            lRenderSession.V = ltmpRay.D

            BackGround = r_RenderSession.Scene.EnvironmentMap.Get_Value(lRenderSession)

        End If


        ' ColorF.Blend mixes the lit base colour with the background using the per-channel
        ' opacity. The specular and light-map terms are then added on top, so highlights stay
        ' visible on fully transparent surfaces.
        Result = ColorF.Blend(ltmpColorValue * AmbientLights, BackGround, lObjectOpacity) + specularLight + diffuseLight


        Return Result

    End Function

    ''' <summary>
    ''' Ray-traced shading is not computed here. The scene's RT engine receives this material and
    ''' does the work.
    ''' </summary>
    Public Overrides Function Get_SurfaceRT(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light) As RTColor
        Return r_RenderSession.Scene.RTParameters.Engine.Get_SurfaceRT(r_RenderSession, arLights, Me)


    End Function

    ''' <summary>
    ''' Returns the diffuse (D), specular (S) and opacity (T) factors. With None these are the raw
    ''' map values. With Conductor, the diffuse intensity, specular intensity and 1 − opacity
    ''' intensity are normalized to sum to 1, then passed back through the maps' ApplyMapAttributes.
    ''' Example: 0.8, 0.5 and 1 − 0.3 = 0.7 sum to 2.0, giving 0.4, 0.25 and 0.35, so T is built
    ''' from 1 − 0.35 = 0.65.
    ''' </summary>
    Public Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As ColorF)
        D = m_DiffuseMap.Get_Value(r_RenderSession)
        S = m_SpecularMap.Get_Value(r_RenderSession)
        T = m_OpacityMap.Get_Value(r_RenderSession)

        Dim ltmpD, ltmpS, ltmpT As Single


        If Not m_EnergyPreserving = EnergyPreservingEnum.None Then
            ltmpD = m_DiffuseMap.Intensity
            ltmpS = m_SpecularMap.Intensity
            ltmpT = 1.0! - m_OpacityMap.Intensity

        End If

        Select Case m_EnergyPreserving
            Case EnergyPreservingEnum.Conductor
                Call GetEnergyPreserving(ltmpD, ltmpS, ltmpT)
                D = m_DiffuseMap.ApplyMapAttributes(ltmpD)
                S = m_SpecularMap.ApplyMapAttributes(ltmpS)
                T = m_OpacityMap.ApplyMapAttributes(1 - ltmpT)
            ' Dielectric uses the already evaluated specular value in place of the specular
            ' intensity, and returns the normalized S directly without ApplyMapAttributes.
            Case EnergyPreservingEnum.Dielectric
                ltmpS = S
                Call GetEnergyPreserving(ltmpD, ltmpS, ltmpT)

                D = m_DiffuseMap.ApplyMapAttributes(ltmpD)
                S = ltmpS
                T = m_OpacityMap.ApplyMapAttributes(1 - ltmpT)

            Case EnergyPreservingEnum.None

        End Select
    End Sub

    ''' <summary>
    ''' Scales the three factors so they sum to 1. When the sum is exactly zero they are left
    ''' unchanged, which avoids a division by zero.
    ''' </summary>
    Private Sub GetEnergyPreserving(ByRef Kd As Single, ByRef Ks As Single, ByRef Kt As Single)
        Dim ltmpFactor As Single

        ltmpFactor = Kd + Ks + Kt
        If Not ltmpFactor = 0.0 Then
            ltmpFactor = 1.0! / ltmpFactor

            Kd = Kd * ltmpFactor
            Ks = Ks * ltmpFactor
            Kt = Kt * ltmpFactor
        End If
    End Sub

    ''' <summary>
    ''' This is the per-channel colour form of the normalization. A channel whose sum is zero gets a
    ''' factor of 1, so that channel of all three inputs stays unchanged.
    ''' </summary>
    Private Sub GetEnergyPreserving(ByRef Kd As ColorF, ByRef Ks As ColorF, ByRef Kt As ColorF)
        Dim ltmpFactor As ColorF

        ltmpFactor = Kd + Ks + Kt

        If Not ltmpFactor.R = 0.0 Then
            ltmpFactor.R = 1.0! / ltmpFactor.R
        Else
            ltmpFactor.R = 1.0
        End If
        If Not ltmpFactor.G = 0.0 Then
            ltmpFactor.G = 1.0! / ltmpFactor.G
        Else
            ltmpFactor.G = 1.0
        End If
        If Not ltmpFactor.B = 0.0 Then
            ltmpFactor.B = 1.0! / ltmpFactor.B
        Else
            ltmpFactor.B = 1.0
        End If

        Kd *= ltmpFactor
        Ks *= ltmpFactor
        Kt *= ltmpFactor
    End Sub

#Region "ReadWrite"
    ''' <summary>
    ''' Registers one schema descriptor per supported Surface format, from 2.3 down to 1.0, each
    ''' with the inner schemas it depends on. Formats 2.1 to 2.3 list the same inner schemas. Format
    ''' 2.0 and earlier reference BRDF type schemas instead of BRDF connection schemas, and the
    ''' oldest formats omit the connection schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim ltmpSchema As N3DXML.N3DSchemaType

        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.3.xsd", , 2.3!, "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , 1.0, "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", , 2.0, "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(ltmpSchema)


        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.2.xsd", , 2.2!, "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , 1.0, "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", , 2.0, "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(ltmpSchema)


        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.1.xsd", , 2.1!, "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , 1.0, "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", , 2.0, "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(ltmpSchema)


        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.0.xsd", , 2.0, "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , 1.0, "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", , 2.0, "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", , 2.0, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(ltmpSchema)

        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.1.xsd", , 1.1!, "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , , "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", , 1.1, "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", , 1.1, ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", , 2.0, ""))
        Schemas.Add(ltmpSchema)

        ltmpSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.0.xsd", , , "su")
        ltmpSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , , "bn"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", , , "mat"))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", , , ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", , , ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", , , ""))
        ltmpSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", , , ""))
        Schemas.Add(ltmpSchema)
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' The arguments are ignored, so every Surface is written under the same fixed base-node
        ' main tag with the material type value.
        MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "mt:n3dmaterial", "mt", True)
    End Sub

    Protected Overrides Sub SetWriterConnectionsTag(ByVal v_ConnectionsTag As N3DNode.BaseNode.ConnectionsTagType)
        ' The connections tag always uses the schema name of the highest version registered in
        ' SetSchemas, so adding a newer schema changes what is written here.
        Dim tmpConnectionsTag As N3DNode.BaseNode.ConnectionsTagType = New N3DNode.BaseNode.ConnectionsTagType("mt", GetN3DSchemaByVersion(GetMaxVersion()).SchemaName)
        MyBase.SetWriterConnectionsTag(tmpConnectionsTag)
    End Sub

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        MyBase.SetReaderMainTag(v_MainElementTag)
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        ' The enum is written by name, for example "Dielectric", and ReadAttributes parses that
        ' same name back.
        Attributes.Add(New N3DXML.N3DXMLAttribute("energypreserving", m_EnergyPreserving.ToString))
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Dim ltmp As String
        ' The attribute is optional. When Read returns Nothing the current mode is kept, and a
        ' name that matches no member of EnergyPreservingEnum makes Enum.Parse throw.
        ltmp = Attributes.Read("energypreserving", False)
        If Not ltmp Is Nothing Then m_EnergyPreserving = CType([Enum].Parse(GetType(EnergyPreservingEnum), ltmp), EnergyPreservingEnum)

        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

    ''' <summary>
    ''' Unlinking clears m_BRDFD. A link to a node that is not a BaseBRDFD leaves the previous BRDF
    ''' in place.
    ''' </summary>
    Private Sub m_ConnBRDFD_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_ConnBRDFD.onLinked
        If Source.LinkedConnection Is Nothing Then
            m_BRDFD = Nothing
        Else
            If TypeOf Source.LinkedConnection.Node Is N3DBRDF.BaseBRDFD Then m_BRDFD = CType(Source.LinkedConnection.Node, N3DBRDF.BaseBRDFD)
        End If
    End Sub

    ''' <summary>
    ''' This mirrors the diffuse handler: unlinking clears m_BRDFS, and only a BaseBRDFS node
    ''' replaces it.
    ''' </summary>
    Private Sub m_ConnBRDFS_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_ConnBRDFS.onLinked
        If Source.LinkedConnection Is Nothing Then
            m_BRDFS = Nothing
        Else
            If TypeOf Source.LinkedConnection.Node Is N3DBRDF.BaseBRDFS Then m_BRDFS = CType(Source.LinkedConnection.Node, N3DBRDF.BaseBRDFS)
        End If
    End Sub

End Class

End Namespace
