' Declares the ray tracer's events, its option enums and the RT_Parameters settings object, plus
' two private helpers for the environment backdrop: a Phong material that ignores lights and a
' hidden sphere editor with inverted normals. RT_Parameters owns both shading engines and exposes
' one of them through Engine, chosen by its RTEngines property. The scene's environment-link
' handler connects the sphere's material to the environment map when a map is linked.
Imports System.ComponentModel

Partial Public NotInheritable Class Scene


    ''' <summary>
    ''' Raised after each rendered row; a handler sets Cancel to True to stop the render.
    ''' </summary>
    Public Event onRaytracing(ByRef Cancel As Boolean)
    ''' <summary>
    ''' Raised after each object is precalculated, with the percentage done and the running octree
    ''' node total.
    ''' </summary>
    Public Event onPrecalcRaytracing(ByRef Percentage As Single, ByRef OcreeNodes As Integer)
    ''' <summary>
    ''' Scene files store these values by member name, so renaming a member changes what is written
    ''' and what can be read back.
    ''' </summary>
    Public Enum RTAntiAliasingEnum As Integer
        None = 0
        AA4 = 1
        GeometricAdaptive = 3
        HaltonAdaptive = 4
    End Enum
    Public Enum RTChannels As Integer
        Color
        Diffuse
        [Specular]
        Emission
    End Enum
    Public Enum RTEngines As Integer
        Standard
        MonteCarlo
    End Enum

    ''' <summary>
    ''' Holds the raytracing settings. Initialize creates both engines and must be called before
    ''' RTEngines is assigned, and Dispose releases them.
    ''' </summary>
    Public Class RT_Parameters

        Private m_Engine As N3DEngine.BaseEngine
        Private m_EngineStandard As N3DEngine.Standard
        Private m_EngineMonteCarlo As N3DEngine.MonteCarlo


        Private m_RTEngines As RTEngines

        Private m_ViewPort As ViewPort

        Private m_BackGroundColor As N3DColor.ColorF
        Private m_Octree As Boolean

        Private m_Octree_Scene_Depth As Integer
        Private m_Octree_Scene_MinFoundElements As Integer
        Private m_Octree_Mesh_Depth As Integer
        Private m_Octree_Mesh_MinFoundElements As Integer
        Private m_Antialiasing As RTAntiAliasingEnum
        Private m_AntialiasThreshold As ThreeStates

        Private m_RTChannels As RTChannels

        Public Sub Initialize()
            m_EngineStandard = New N3DEngine.Standard
            m_EngineMonteCarlo = New N3DEngine.MonteCarlo
            m_Engine = m_EngineStandard
        End Sub

        ''' <summary>
        ''' Only the two engines are released here.
        ''' </summary>
        Public Sub Dispose()
            If m_EngineStandard IsNot Nothing Then m_EngineStandard.Dispose()
            If m_EngineMonteCarlo IsNot Nothing Then m_EngineMonteCarlo.Dispose()
        End Sub

        <Browsable(True)> _
        Public ReadOnly Property Engine() As N3DEngine.BaseEngine
            Get
                Return m_Engine
            End Get
        End Property

        ''' <summary>
        ''' RayTracing sets this at the start of each render, and RayTrace reads the camera from it.
        ''' </summary>
        <Browsable(False)> _
        Property ViewPort() As ViewPort
            Get
                Return m_ViewPort
            End Get
            Set(ByVal Value As ViewPort)
                m_ViewPort = Value
            End Set
        End Property


        Public Property BackGroundColor() As N3DColor.ColorF
            Get
                Return m_BackGroundColor
            End Get
            Set(ByVal Value As N3DColor.ColorF)
                m_BackGroundColor = Value
            End Set
        End Property


        Public Property Octree() As Boolean
            Get
                Return m_Octree
            End Get
            Set(ByVal Value As Boolean)
                m_Octree = Value
            End Set
        End Property

        '---------------- 
        <Browsable(False)> _
        Property Octree_Scene_Depth() As Integer
            Get
                Return m_Octree_Scene_Depth
            End Get
            Set(ByVal value As Integer)
                m_Octree_Scene_Depth = value
            End Set
        End Property

        Property Octree_Scene_MinFoundElements() As Integer
            Get
                Return m_Octree_Scene_MinFoundElements
            End Get
            Set(ByVal Value As Integer)
                m_Octree_Scene_MinFoundElements = Value
            End Set
        End Property


        <Browsable(False)> _
        Property Octree_Mesh_Depth() As Integer
            Get
                Return m_Octree_Mesh_Depth
            End Get
            Set(ByVal value As Integer)
                m_Octree_Mesh_Depth = value
            End Set
        End Property

        Property Octree_Mesh_MinFoundElements() As Integer
            Get
                Return m_Octree_Mesh_MinFoundElements
            End Get
            Set(ByVal Value As Integer)
                m_Octree_Mesh_MinFoundElements = Value
            End Set
        End Property

        Public Property Antialiasing() As RTAntiAliasingEnum
            Get
                Return m_Antialiasing
            End Get
            Set(ByVal Value As RTAntiAliasingEnum)
                m_Antialiasing = Value
            End Set
        End Property

        Public Property AntialiasThreshold() As ThreeStates
            Get
                Return m_AntialiasThreshold
            End Get
            Set(ByVal Value As ThreeStates)
                m_AntialiasThreshold = Value
            End Set
        End Property

        Public Property RTChannels() As RTChannels
            Get
                Return m_RTChannels
            End Get
            Set(ByVal Value As RTChannels)
                m_RTChannels = Value
            End Set
        End Property


        ''' <summary>
        ''' Besides storing the choice, points Engine at the matching engine instance created by
        ''' Initialize.
        ''' </summary>
        Public Property RTEngines() As RTEngines
            Get
                Return m_RTEngines
            End Get
            Set(ByVal value As RTEngines)
                m_RTEngines = value
                Select Case m_RTEngines
                    Case Scene.RTEngines.Standard
                        m_Engine = m_EngineStandard
                    Case Scene.RTEngines.MonteCarlo
                        m_Engine = m_EngineMonteCarlo

                End Select

            End Set
        End Property

    End Class

    ''' <summary>
    ''' Phong variant whose light step returns zero diffuse and zero specular, so shading from
    ''' lights adds nothing to this material.
    ''' </summary>
    Private Class PhongWithOutLights
        Inherits N3DMaterial.Phong

        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light, ByRef DColor As N3DColor.ColorF, ByRef SColor As N3DColor.ColorF)
            DColor = N3DColor.ColorF.Zero
            SColor = N3DColor.ColorF.Zero

        End Sub

    End Class

    ''' <summary>
    ''' Hidden editor instance that holds a large geosphere used as the environment backdrop. It
    ''' renders in scanline only and cannot be saved, selected or receive mouse events.
    ''' </summary>
    Private Class EnvEditor
        Inherits N3DEditing.N3DEditor

        Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Dim MaxSize As Integer = 2000000
            Visible = False
            m_CanRender = True

            m_CanRenderWireframe = False
            m_CanRenderScanline = True
            m_CanSave = False
            m_CanSelect = False
            m_CanFireEventsMouse = False


            ' The size is three times MaxSize on each axis, which is 6,000,000 units.
            Size = New Point3D(MaxSize * 3, MaxSize * 3, MaxSize * 3)

            Dim Mat As New PhongWithOutLights()
            Mat.CanSave = False
            Mat.DiffuseMap.Intensity = 1.0!
            Mat.SpecularMap.Intensity = 0.0!
            Mat.AmbientMap.Intensity = 1.0!
            ' The ambient map carries the environment at full intensity and flipped, while
            ' specular is set to zero.
            Mat.AmbientMap.Flip = Flip3D.True
            Material = Mat
        End Sub

        Private m_Details As Integer = 4
        Public Property Details() As Integer
            Get
                Return m_Details
            End Get
            Set(ByVal Value As Integer)
                m_Details = Value
                ' Each time Details is set, the new geosphere detail is followed by the same
                ' no-Z-test and inverted-normal settings that CreateMesh applies.
                CType(MyBase.Shape, N3DShape.Primitive.GeoSphere).Details = m_Details
                CType(Shape, N3DShape.Mesh).TestZBuffer = False
                CType(Shape, N3DShape.Mesh).InvertNormal()
            End Set
        End Property

        Protected Overrides Sub CreateMesh()
            m_Name = "EnvEditor"
            ' Geosphere built from an icosahedron at detail 4, matching the default value of
            ' m_Details.
            Dim Sphere As N3DShape.Mesh = New N3DShape.Primitive.GeoSphere(4, N3DShape.Primitive.GeoSphere.GeoEnum.Icosa)

            Sphere.TestZBuffer = False
            SetShapeNoConnection(Sphere)
            CType(Shape, N3DShape.Mesh).InvertNormal()
        End Sub

    End Class

End Class
