' Renders a viewport by ray tracing. RayTracing first prepares the scene: shadow precalculation,
' transforming every renderable instance into the camera, per-shape precalculation and, when the
' Octree flag is set, the scene octree that CheckIntersection walks. It then fills the viewport's
' byte buffer pixel by pixel from one of three samplers, all of which end in Scan_Raytracing.
' Scan_Raytracing builds a camera ray, and RayTrace takes the nearest hit from CheckIntersection
' and asks the hit material for a colour, or falls back to the background colour or environment
' map on a miss. Precalc data and the octree exist only for the length of one RayTracing call and
' are released in its Finally block.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports N3Dv1.N3DEngine
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Partial Public NotInheritable Class Scene

#Region "Raytracing"

    ''' <summary>
    ''' Distance that means "no hit". CheckIntersection starts its search at this value and accepts
    ''' only hits strictly below it, and RayTrace treats any distance at or above it as a miss.
    ''' </summary>
    Public Shared ReadOnly RT_MaxLenght As Single = 100000000000000.0F
    ' RayTracing
    Private m_RTParameters As RT_Parameters

    ''' <summary>
    ''' The object behind this property is replaced by BeforeInitializeRT every time the scene
    ''' initialises, including after Clear, so a reference taken before Clear no longer belongs to
    ''' the scene.
    ''' </summary>
    Public ReadOnly Property RTParameters() As RT_Parameters
        Get
            Return m_RTParameters
        End Get
    End Property

    ''' <summary>
    ''' Scene-level octree over the renderable objects. CreateOctree builds it during RayTracing and
    ''' RayTracing's Finally block disposes it, so it is usable only while a render is running.
    ''' </summary>
    Private m_OcTreeScreen As N3DOctree.OcTreeScene
    ''' <summary>
    ''' Half-width of the jitter square used by the adaptive sampler, in the same screen units as
    ''' the X and Y passed to Scan_Raytracing.
    ''' </summary>
    Private m_RTAntialiasingSizeValue As Single

    ''' <summary>
    ''' Runs before the scene is disposed and releases the raytracing resources: the octree left
    ''' from the last render, the environment map and the engines held by the parameters.
    ''' </summary>
    Private Sub BeforeDisposeRT(ByVal source As N3DDispose, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose
        If m_OcTreeScreen IsNot Nothing Then
            m_OcTreeScreen.Dispose()
        End If
        If m_EnvironmentMap IsNot Nothing Then
            m_EnvironmentMap.Dispose()
        End If
        m_RTParameters.Dispose()
    End Sub

    'Default raytracing parameters
    Private Sub BeforeInitializeRT() Handles Me.BeforeInitialize
        ' A fresh parameter set replaces the old one on every initialisation, so loaded or
        ' user-set raytracing options return to these defaults on Clear.
        m_RTParameters = New RT_Parameters
        m_RTParameters.BackGroundColor = New N3DColor.ColorF(System.Drawing.Color.White)
        m_RTParameters.Octree = True
        m_RTParameters.Octree_Mesh_Depth = 8
        m_RTParameters.Octree_Mesh_MinFoundElements = 15
        m_RTParameters.Octree_Scene_Depth = 6
        m_RTParameters.Octree_Scene_MinFoundElements = 15
        m_RTParameters.Antialiasing = RTAntiAliasingEnum.None
        m_RTParameters.AntialiasThreshold = ThreeStates.Medium
        m_RTAntialiasingSizeValue = 0.6F
        ' Initialize must come before RTEngines is assigned. The RTEngines setter copies one of
        ' the engine fields created by Initialize into Engine, and before this call those fields
        ' are still Nothing.
        m_RTParameters.Initialize()
        m_RTParameters.RTEngines = RTEngines.Standard
        m_RTParameters.RTChannels = RTChannels.Color
    End Sub

    ''' <summary>
    ''' Renders the clip area of v_Viewport into its image buffer, one row at a time. It raises
    ''' onPrecalcRaytracing during shape precalculation and onRaytracing after each row; a handler
    ''' that sets that ByRef argument to True stops the render. Exceptions are rethrown wrapped in
    ''' N3DException.Exception.
    ''' </summary>
    Public Sub RayTracing(ByVal v_Viewport As ViewPort)
        Dim YBufferOffset As Integer
        Dim ScreenWidth As Integer
        Dim x As Integer
        Dim y As Integer
        Dim ImageBuffer() As Byte
        Dim NumVertexRayTracing As Integer = 0
        Dim RTColor As N3DColor.RTColor
        Dim objCamera As N3DInstance.BaseCamera
        Try

            ' Forces a full collection and waits for finalizers before any render data is built.
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' A missing viewport and a viewport without an image raise the same exception.
            If v_Viewport Is Nothing Then
                Throw New N3DException.ScreenBufferNothingException()
            End If
            If v_Viewport.Image Is Nothing Then
                Throw New N3DException.ScreenBufferNothingException()
            End If

            Ray.ResetStatistics()

            ' Stored before anything else because RayTrace reads the camera through
            ' m_RTParameters.ViewPort for every ray.
            m_RTParameters.ViewPort = v_Viewport

            objCamera = m_RTParameters.ViewPort.Camera
            Dim NumVertexScanLine, numProcessedVertex As Integer

            ' Count renderable instances
            numProcessedVertex = 0
            ' NumVertexScanLine counts instances, not vertices. It is the number of objects that
            ' pass the same filter as the precalc loop below, and it is the denominator of the
            ' progress percentage.
            NumVertexScanLine = 0
            For Each Instance As N3DInstance.BaseInstance In m_colObject
                With Instance
                    If .Visible Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                If .CanRenderScanline Then
                                    If .PrecalcShape IsNot Nothing Then
                                        NumVertexScanLine += 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next
            ' Shadows come first because PrecalcScanlineShadows transforms every instance into
            ' each light's camera. The loop below then transforms them into the view camera;
            ' reversing the order would leave them in the last light's space.
            PrecalcScanlineShadows(ViewPort.RenderScanLineType.Phong, False)

            ' All instances, not just objects, are transformed into the view camera before shapes
            ' are precalculated.
            For Each Instance As N3DInstance.BaseInstance In m_colMainInstance
                With Instance
                    If .Visible Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                .Transform(objCamera)
                            End If
                        End If
                    End If
                End With
            Next

            For Each Instance As N3DInstance.BaseInstance In m_colObject
                With Instance
                    If .Visible Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                If .CanRenderScanline Then
                                    If .PrecalcShape IsNot Nothing Then
                                        .PrecalcShape.Precalc(m_RTParameters)
                                        Dim objMesh As N3DShape.Mesh = modNow3D.get_MeshShape(Instance)
                                        ' Only mesh shapes add to the reported node total, through
                                        ' their octree NodesCount.
                                        If objMesh IsNot Nothing Then NumVertexRayTracing += objMesh.Octree.NodesCount
                                        numProcessedVertex += 1

                                        ' Progress is the share of counted objects handled so far;
                                        ' for example, 3 of 12 gives 25. The running octree node
                                        ' total is passed as the second argument.
                                        RaiseEvent onPrecalcRaytracing(CSng(numProcessedVertex) / CSng(NumVertexScanLine) * 100.0F, NumVertexRayTracing)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next

            ' The viewport size is refreshed before ClipArea, XBuffer and Buffer are read below.
            m_RTParameters.ViewPort.RefreshSize()
            ' Without the octree, CheckIntersection tests each object in turn for every ray.
            If RTParameters.Octree Then CreateOctree(objCamera, RTParameters)

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try


        Dim ViewPortClipArea As ClipArea

        ViewPortClipArea = m_RTParameters.ViewPort.ClipArea
        ' Right and Down are reduced by one so that the inclusive For loops below stop one short
        ' of the stored bounds.
        ViewPortClipArea.Right -= 1
        ViewPortClipArea.Down -= 1

        ' XBuffer serves as the byte stride of one row in the image buffer.
        ScreenWidth = m_RTParameters.ViewPort.XBuffer
        ImageBuffer = m_RTParameters.ViewPort.Buffer

        Dim stopped As Boolean = False
        Try
            Dim C As Integer
            For y = ViewPortClipArea.Top To ViewPortClipArea.Down
                YBufferOffset = ScreenWidth * y
                For x = ViewPortClipArea.Left To ViewPortClipArea.Right
                    ' Byte offset of the pixel is the row stride times y plus three bytes per
                    ' pixel. For example, XBuffer 1920, y 2 and x 5 give 3840 + 15 = 3855.
                    C = YBufferOffset + x * 3

                    ' Both adaptive modes share one sampler, which reads the mode again to choose
                    ' its convergence test.
                    Select Case m_RTParameters.Antialiasing
                        Case RTAntiAliasingEnum.GeometricAdaptive, RTAntiAliasingEnum.HaltonAdaptive
                            RTColor = Scan_AdaptiveAntialiasingRaytracing(objCamera, x, y)

                        Case RTAntiAliasingEnum.AA4
                            RTColor = Scan_AntialiasingRaytracing(objCamera, x, y)
                        Case RTAntiAliasingEnum.None
                            RTColor = Scan_Raytracing(objCamera, x, y)
                    End Select

                    ' RTChannels selects what is written to the buffer: the combined colour, or
                    ' only the diffuse, specular or emission channel of the same sample.
                    Select Case RTParameters.RTChannels
                        Case RTChannels.Color
                            Dim ColorF As N3DColor.ColorF = RTColor.ToColorF
                            ColorF.ToBMPBuffer(ImageBuffer, C)
                        Case RTChannels.Diffuse
                            RTColor.DiffuseChannel.ToBMPBuffer(ImageBuffer, C)
                        Case RTChannels.Specular
                            RTColor.SpecularChannel.ToBMPBuffer(ImageBuffer, C)
                        Case RTChannels.Emission
                            RTColor.EmissionChannel.ToBMPBuffer(ImageBuffer, C)
                    End Select
                    ' Windows messages are pumped every tenth column and again after each row, so
                    ' the UI keeps responding during the long loop.
                    If x Mod 10 = 0 Then Application.DoEvents()

                Next
                ' Get_ImageBuffer is called once per finished row, before onRaytracing lets a
                ' handler stop the render. Exit Sub still runs the Finally block below.
                m_RTParameters.ViewPort.Get_ImageBuffer()
                RaiseEvent onRaytracing(stopped)
                If stopped Then
                    Exit Sub
                End If

                Application.DoEvents()
            Next


        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        Finally

            ' Runs on completion, cancel or error: the precalc data of every renderable instance
            ' is cleared and the octree is disposed, so the next render rebuilds both.
            For Each Instance As N3DInstance.BaseInstance In m_colMainInstance
                With Instance
                    If .Visible Then
                        If Not .Equals(objCamera) Then
                            If .CanRender Then
                                If .PrecalcShape IsNot Nothing Then
                                    .PrecalcShape.Clear()
                                End If
                            End If
                        End If
                    End If
                End With
            Next


            If m_OcTreeScreen IsNot Nothing Then
                m_OcTreeScreen.Dispose()
            End If

            GC.Collect()
            GC.WaitForPendingFinalizers()

        End Try
    End Sub


    ''' <summary>
    ''' Traces one primary ray through screen position (X, Y), which may be fractional for
    ''' antialiasing samples, then applies the camera's exposure and gamma to the result.
    ''' </summary>
    Public Function Scan_Raytracing(ByVal objCamera As N3DInstance.BaseCamera, ByVal X As Single, ByVal Y As Single) As N3DColor.RTColor
        Dim RTPoint As Point3D
        Dim RTVector As Point3D
        Dim RTColor As N3DColor.RTColor

        Try
            objCamera.RT_GetPerspectiveRay(X, Y, RTVector, RTPoint)

            RTVector.Normalize()
            ' ***********RAYTRACING CASTING**********
            Dim RTRay As Ray = New Ray(RTPoint, RTVector, Ray.RayType.Screen)

            RTColor = RayTrace(RTRay, 0)
            If objCamera.Exposure <> 0 Then
                ' Exposure works in powers of two: 1 doubles the colour, -1 halves it, and 0 skips
                ' the step.
                RTColor = RTColor * 2 ^ CDbl(objCamera.Exposure)
            End If

            If objCamera.Gamma <> 1 Then
                ' Gamma is clamped into 1..100 before the inverse power is taken; gamma 2.2 raises
                ' the colour to about 0.4545. Any value below 1 becomes 1 and leaves the colour
                ' unchanged.
                RTColor = RTColor ^ (1 / Clamp(objCamera.Gamma, 1, 100))

            End If
            Return RTColor

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try

    End Function

    ''' <summary>
    ''' Overload that finds the nearest hit itself before shading.
    ''' </summary>
    Public Function RayTrace(ByVal RTRay As Ray, ByVal v_Depth As Integer) As N3DColor.RTColor
        Dim IntersectionPoint As IntersectionPoint
        IntersectionPoint = CheckIntersection(RTRay)
        Return RayTrace(RTRay, v_Depth, IntersectionPoint)
    End Function

    ''' <summary>
    ''' Shades a ray whose nearest hit is already known. v_Depth and the hit's intersection count
    ''' are stored on the render session for the material to use.
    ''' </summary>
    Public Function RayTrace(ByVal RTRay As Ray, ByVal v_Depth As Integer, ByVal v_IntersectionPoint As IntersectionPoint) As N3DColor.RTColor
        Dim IntersectionPoint As IntersectionPoint

        IntersectionPoint = v_IntersectionPoint

        Dim intersectionMaterial As N3DMaterial.BaseMaterial = Nothing

        If IntersectionPoint.Instance IsNot Nothing Then
            intersectionMaterial = IntersectionPoint.Instance.Material
            If intersectionMaterial Is Nothing Then
                ' An instance without a material uses the global default material, and this line
                ' sets that material's colour map input to the instance colour. Because the
                ' material is shared, this value changes from hit to hit.
                modNow3D.g_DefaultMaterial.ColorMap.InConnection.SetValue(IntersectionPoint.Instance.Color)
                intersectionMaterial = modNow3D.g_DefaultMaterial
            End If
        End If

        ' Each ray gets a new session that carries the camera, scene, hit instance, material and
        ' ray into the material's shading.
        Dim RTSession As RenderSession = New RenderSession()
        RTSession.SetRTAttributes(m_RTParameters.ViewPort.Camera, Me, IntersectionPoint.Instance, intersectionMaterial, RTRay)

        RTSession.Intersections = IntersectionPoint.IntersectionCount
        RTSession.Depth = v_Depth

        RTSession.V = RTRay.D
        RTSession.V.Normalize()

        Dim arLights() As N3DInstance.Light


        ' A distance at or above RT_MaxLenght means CheckIntersection found nothing.
        If IntersectionPoint.Distance < Scene.RT_MaxLenght Then
            arLights = N3DInstance.Light.ToArray(Lights)
            RTSession.N = IntersectionPoint.N
            RTSession.N.Normalize()
            RTSession.NOld = RTSession.N
            RTSession.P = IntersectionPoint.P


            ' The ray's length is cut to the hit distance before shading.
            RTRay.Length = IntersectionPoint.Distance

            RayTrace = RTSession.Material.Get_SurfaceRT(RTSession, arLights)
            RayTrace.Alpha = 0
            RayTrace.Depth = IntersectionPoint.Distance
        Else
            ' When nothing is linked to the environment map's input, the flat background colour is
            ' used.
            If m_EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                RayTrace = m_RTParameters.BackGroundColor.ToRTColor
            Else
                RayTrace = m_EnvironmentMap.Get_Value(RTSession).ToRTColor()
            End If

            RayTrace.Alpha = 0

            ' A miss records RT_MaxLenght as its depth, the same value that marks "no hit" in
            ' CheckIntersection.
            RayTrace.Depth = RT_MaxLenght
        End If
    End Function


    ''' <summary>
    ''' Returns the nearest hit along RTRay. If nothing is hit, the result keeps Distance =
    ''' RT_MaxLenght and leaves its other fields at their defaults.
    ''' </summary>
    Public Function CheckIntersection(ByVal RTRay As Ray) As IntersectionPoint
        Dim CurrentIntersection As IntersectionPoint
        Dim BestIntersection As IntersectionPoint

        Dim NodesList As List(Of N3DInstance.BaseInstance)

        BestIntersection.Distance = RT_MaxLenght

        If m_RTParameters.Octree Then
            ' This branch needs m_OcTreeScreen as built by CreateOctree, which RayTracing runs
            ' before any ray is cast. Traversal returns the candidate instances for the ray's
            ' origin and direction.
            NodesList = m_OcTreeScreen.Traversal(RTRay.O, RTRay.D)

            For Each Instance As N3DInstance.Object In NodesList
                With Instance
                    CurrentIntersection = .Shape.Get_IntersectRay(Instance, RTRay, m_RTParameters)
                    ' Strict less-than keeps the first of two equally distant hits. When the shape
                    ' leaves Instance empty, the hit is tagged with the instance being tested.
                    If CurrentIntersection.Distance < BestIntersection.Distance And CurrentIntersection.Distance < RT_MaxLenght Then
                        BestIntersection = CurrentIntersection
                        If CurrentIntersection.Instance Is Nothing Then
                            BestIntersection.Instance = Instance
                        End If
                    End If
                End With
            Next
        Else
            ' Without the octree, every visible, renderable scanline object that has a shape is
            ' tested.
            For Each Instance As N3DInstance.BaseInstance In m_colObject
                With Instance
                    If .Visible Then
                        If .Shape IsNot Nothing Then
                            If .CanRender Then
                                If .CanRenderScanline Then


                                    CurrentIntersection = .Shape.Get_IntersectRay(Instance, RTRay, m_RTParameters)
                                    If CurrentIntersection.Distance < BestIntersection.Distance And CurrentIntersection.Distance < RT_MaxLenght Then
                                        BestIntersection = CurrentIntersection
                                        If CurrentIntersection.Instance Is Nothing Then
                                            BestIntersection.Instance = Instance
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
            Next
        End If

        CheckIntersection = BestIntersection
    End Function

    ''' <summary>
    ''' Fixed four-sample supersampling for AA4. It traces rays at (X±0.25, Y±0.25), sums the four
    ''' colours and multiplies by 0.25 to get their mean.
    ''' </summary>
    Private Function Scan_AntialiasingRaytracing(ByVal objCamera As N3DInstance.BaseCamera, ByVal X As Single, ByVal Y As Single) As N3DColor.RTColor
        Dim RTColor As N3DColor.RTColor
        Dim SampleX As Single()
        ' Index 0 is not read; the loops use indices 1 and 2.
        ReDim SampleX(2)
        Dim i, j As Integer
        Dim ySample As Single
        Dim ApertureLens As Single


        RTColor = N3DColor.RTColor.Zero


        Select Case m_RTParameters.Antialiasing
            Case RTAntiAliasingEnum.AA4
                SampleX(1) = -0.25!
                SampleX(2) = 0.25!

                '#####################
                'Aperture of lens [mm]
                '#####################
                ApertureLens = 0.25!
        End Select

        For i = 1 To 2
            Dim xSample As Single = X + SampleX(i)
            For j = 1 To 2
                ySample = Y + SampleX(j)
                RTColor += Scan_Raytracing(objCamera, xSample, ySample)
            Next
        Next

        Scan_AntialiasingRaytracing = RTColor * ApertureLens
    End Function


#End Region


End Class
