' Computes the color of a surface hit for the ray tracer, combining diffuse, specular, reflection,
' refraction and a light map into one RTColor. Get_SurfaceRT works in a fixed order: bump the
' normal, decide whether the ray is inside a transparent body, gather lights and ambient, apply
' energy-preserving factors, then blend refraction and add reflection, each traced recursively
' only below its depth limit. Several steps change the session's N or V in place and restore them,
' and RT_GetRefraction keeps a stack of refraction indices on the ray.
Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DColor

Namespace N3DEngine
Public Class Standard : Inherits BaseEngine

#Region " Declarations "

    Protected m_ReflectionMaxDepth As Int32
    Protected m_RefractionMaxDepth As Int32

#End Region

#Region " Constructors "

    Public Sub New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()

        With Me

            Try

                ' Defaults: reflected rays are traced below depth 2, refracted rays below depth 3.
                .m_ReflectionMaxDepth = 2
                .m_RefractionMaxDepth = 3

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End With

    End Sub

#End Region

#Region " Methods "

#Region " OVERRIDED "

    ''' <summary>
    ''' Clears the ressource as the instance is new-ed
    ''' </summary>
    Public Overrides Sub Clear()

        With Me

            Try

                MyBase.Clear()

                .Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End With

    End Sub

#End Region

#Region " NOT OVERRIDED "

    ''' <summary>
    ''' Determines the reflection recursion limit
    ''' </summary>
    Public Overridable Property ReflectionMaxDepth() As Int32
        Set(ByVal Value As Int32)

            Me.m_ReflectionMaxDepth = Value

        End Set
        Get

            Return Me.m_ReflectionMaxDepth

        End Get
    End Property

    ''' <summary>
    ''' Determines the refraction recursion limit.
    ''' </summary>
    Public Overridable Property RefractionMaxDepth() As Int32
        Set(ByVal Value As Int32)

            Me.m_RefractionMaxDepth = Value

        End Set
        Get

            Return Me.m_RefractionMaxDepth

        End Get
    End Property

    ''' <summary>
    ''' Gets the resulting color for a RenderSession. This value take in count
    ''' the lights accesible from the ray.
    ''' </summary>
    ''' <param name="r_RenderSession">The referenced renderSession</param>
    ''' <param name="arLights">Array of Lights</param>
    ''' <returns>A color, in the form of RTColor</returns>
    Public Overrides Function Get_SurfaceRT(ByRef r_RenderSession As RenderSession, _
                                            ByRef arLights() As Light, _
                                            ByVal v_Material As BaseMaterial) As RTColor

        Dim vInside As Boolean

        Dim DiffuseColor As ColorF = ColorF.Zero
        Dim SpecularColor As ColorF = ColorF.Zero

        Dim LightIntensity As Single
        Dim LightIntensityAmbient As Single

        Dim objMatSurf As Surface = Nothing

        ' Most steps need Surface members; for other materials objMatSurf stays Nothing and those
        ' steps are skipped.
        If TypeOf v_Material Is Surface Then
            objMatSurf = DirectCast(v_Material, Surface)
        End If

        '------
        ' Bump calculation

        If Not objMatSurf Is Nothing Then

            With objMatSurf.BumpMap

                If .Intensity > 0 Then

                    If Not .InConnectionLinked Is Nothing Then

                        Dim BumpPoint As Point3D = .Get_Value(r_RenderSession)
                        ' Every later step uses this perturbed, renormalized normal.
                        r_RenderSession.N += BumpPoint
                        r_RenderSession.N.Normalize()

                    End If
                End If

            End With

        End If

        '------
        ' Transparency

        Dim RefractionColor As New ColorF
        vInside = False

        If v_Material.OpacityMap.Intensity < 1 Then ' If is transparent

            ' Check for refraction
            If r_RenderSession.N.DOT(r_RenderSession.Ray.D) > 0 Then

                vInside = False

            Else

                ' Against the normal, inside is the negation of Pair on the intersections; a
                ' positive dot product always counts as outside.
                vInside = Not Pair(r_RenderSession.Intersections)
                
            End If
            r_RenderSession.Ray.Inside = vInside
            ' The normal is flipped while inside so lighting uses the side facing the ray; it is
            ' flipped back after energy preserving.
            If vInside Then r_RenderSession.N.Invert()

        End If

        '------
        ' Main Texture

        Dim DiffuseMap As ColorF = v_Material.ColorMap.Get_Value(r_RenderSession)

        '------
        ' Diffuse Color

        ' PointLights
        v_Material.Get_SurfaceLights(r_RenderSession, arLights, DiffuseColor, SpecularColor)

        ' Ambient

        If Not objMatSurf Is Nothing Then

            '------
            ' Ambient Implementation
            ' We "fake" the lights

            Dim vTempViewPoint As Point3D = r_RenderSession.V
            ' The ambient map is sampled with the view set to the reversed normal.
            r_RenderSession.V = -r_RenderSession.N

            Dim MtAmbient As ColorF = objMatSurf.AmbientMap.Get_Value(r_RenderSession)
            r_RenderSession.V = vTempViewPoint

            DiffuseColor += MtAmbient

        End If

        DiffuseColor *= DiffuseMap

        '------
        ' Diffuse Preserving

        Dim AbsorbColor As ColorF = colorf.Null
        ' For materials that are not Surface, LightIntensity stays 0, which zeroes the diffuse
        ' term.
        If Not objMatSurf Is Nothing Then objMatSurf.UseEnergyPreserving(r_RenderSession, LightIntensity, LightIntensityAmbient, AbsorbColor)

        If vInside Then r_RenderSession.N.Invert()
        DiffuseColor *= LightIntensity

        ' Transparency mapping

        If v_Material.OpacityMap.Intensity < 1 And r_RenderSession.Depth < Me.m_RefractionMaxDepth AndAlso Not objMatSurf Is Nothing Then ' If is transparent

            ' Check for refraction

            RefractionColor = Me.RT_GetRefraction(r_RenderSession, objMatSurf)
            ' AbsorbColor weights the mix between the lit color and the refracted color.
            DiffuseColor = ColorF.Blend(DiffuseColor, RefractionColor, AbsorbColor)

        End If

        '------
        ' Reflection

        If Not objMatSurf Is Nothing AndAlso objMatSurf.ReflectMap.Intensity > 0 Then

            Dim ReflectColor As ColorF

            ' At or past the limit, the reflect map is sampled along the mirrored view instead of
            ' tracing.
            If r_RenderSession.Depth < Me.m_ReflectionMaxDepth Then ' Below our max depth accepted

                Dim R As Ray = Ray.Reflection(r_RenderSession)

                ' A reflection with positive dot product against NOld is rebuilt from NOld, and N
                ' is restored afterwards.
                If R.D.DOT(r_RenderSession.NOld) > 0 Then
                    Dim vNTemp As Point3D = r_RenderSession.N
                    r_RenderSession.N = r_RenderSession.NOld
                    R = Ray.Reflection(r_RenderSession)
                    r_RenderSession.N = vNTemp
                End If

                ReflectColor = Me.RT_GetReflect(r_RenderSession, R, objMatSurf)

            Else ' OverDepth

                Dim vTempViewPoint As Point3D = r_RenderSession.V
                r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)

                ReflectColor = objMatSurf.ReflectMap.Get_Value(r_RenderSession)

                r_RenderSession.V = vTempViewPoint

            End If

            ' Added to specular, so the specular map and LightIntensityAmbient below scale
            ' reflection too.
            SpecularColor += ReflectColor

        End If

        '------
        ' Specular Color

        Dim SpecularMap As ColorF = ColorF.Zero
        If Not objMatSurf Is Nothing Then SpecularMap = objMatSurf.SpecularColorMap.Get_Value(r_RenderSession)

        SpecularColor *= SpecularMap

        ' Specular Preserving
        SpecularColor *= LightIntensityAmbient

        Dim LightMapColor As ColorF = ColorF.Zero
        If Not objMatSurf Is Nothing Then LightMapColor = objMatSurf.LightMap.Get_Value(r_RenderSession)

        Dim RTCol As New RTColor(DiffuseColor, SpecularColor, LightMapColor, 0, 0)

        Return RTCol

    End Function

    ''' <summary>
    ''' Get the refraction color bouncing a ray in a refractive surface
    ''' </summary>
    ''' <param name="r_RenderSession">A Scene in wich the ray refracts</param>
    ''' <param name="objMatSurf">The surface responsible for the reflection</param>
    ''' <returns>The color of the bouncing</returns>
    Private Function RT_GetRefraction(ByRef r_RenderSession As RenderSession, _
                                      ByVal objMatSurf As Surface) As ColorF

        Dim Ior1, Ior2 As Single

        ' arIors is a stack of media indices with IorCount at the top; entering pushes, leaving
        ' pops. Ior1 is the medium left, Ior2 the one entered.
        With r_RenderSession.Ray
            If .Inside Then

                Ior1 = objMatSurf.IORMap.Get_Value(r_RenderSession)
                Dim x As Int32 = .IorCount - 1
                ' Leaving: the entry below the top becomes Ior2 and the top is dropped; with
                ' nothing below, 1.0003 is used and the stack emptied.
                If x > 0 Then
                    Ior2 = .arIors(x)

                    .IorCount -= 1
                    ReDim Preserve .arIors(.IorCount)

                Else
                    Ior2 = 1.0003
                    .IorCount = 0
                    ReDim Preserve .arIors(0)

                End If

            Else

                ' Example: entering index 1.5 with an empty stack gives Ior1 1.0003, Ior2 1.5,
                ' IorCount 1; leaving gives Ior1 1.5, Ior2 1.0003, IorCount 0.
                If .IorCount > 0 Then
                    Ior1 = .arIors(.IorCount)
                Else
                    Ior1 = 1.0003
                End If

                Ior2 = objMatSurf.IORMap.Get_Value(r_RenderSession)
                .IorCount += 1
                ReDim Preserve .arIors(.IorCount)
                .arIors(.IorCount) = Ior2

            End If
        End With

        Dim R As Ray = Ray.Refraction(r_RenderSession, r_RenderSession.Ray.Inside, Ior1, Ior2)

        ' Traced one level deeper; Get_SurfaceRT calls this only below RefractionMaxDepth.
        Return r_RenderSession.Scene.RayTrace(R, r_RenderSession.Depth + 1).ToColorF()


    End Function

    ''' <summary>
    ''' Get the reflection color
    ''' </summary>
    Protected Overridable Function RT_GetReflect(ByRef r_RenderSession As RenderSession, _
                                                 ByVal RRay As Ray, _
                                                 ByVal objMatSurf As Surface) As ColorF

        Dim IntersectReflect As IntersectionPoint = r_RenderSession.Scene.CheckIntersection(RRay)

        Dim nColor As ColorF

        ' A hit, or a map with no linked input, traces the ray deeper scaled by the map intensity;
        ' a miss with a linked map samples the map along the mirrored view.
        If Not IntersectReflect.Instance Is Nothing Or _
                   objMatSurf.ReflectMap.InConnectionLinked Is Nothing Then

            nColor = r_RenderSession.Scene.RayTrace(RRay, r_RenderSession.Depth + 1).ToColorF() * objMatSurf.ReflectMap.Intensity

        Else

            Dim vTempViewPoint As Point3D = r_RenderSession.V
            r_RenderSession.V = Point3D.GetVectorReflected(r_RenderSession.V, r_RenderSession.N)

            nColor = objMatSurf.ReflectMap.Get_Value(r_RenderSession)

            r_RenderSession.V = vTempViewPoint

        End If

        Return nColor

    End Function

#End Region

#End Region

End Class

End Namespace
