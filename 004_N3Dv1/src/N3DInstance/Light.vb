' Defines a light instance of four kinds and works out the coloured intensity it gives a surface
' point during rendering. Get_SurfaceLight finds the light direction and scales m_ValueEP by a
' precomputed spot falloff table or a cone cutoff. When shadows are on, it also multiplies by a
' depth test against a hidden camera and viewport that the light owns. The setters keep this
' derived state in step, and UpdateCameraTransformation must run before shadow tests so the camera
' matrix is current. The light also registers its XML schemas and reads and writes its attributes.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DEventArgs
Imports N3Dv1.N3DUndo
Imports N3DXML

Namespace N3DInstance

''' <summary>
''' A <see cref="N3Dv1.N3DInstance.BaseLight">Light</see> instance.
''' </summary>
Public Class Light
    Inherits BaseLight

#Region "Enumerations"
    ''' <summary>
    ''' Enumeration for types of <see cref="N3Dv1.N3DInstance.Light">light</see>.
    ''' </summary>
    Enum LightType As Integer
        Point = 0
        SpotUniform = 1
        SpotCone = 2
        Infinity = 3
    End Enum
#End Region

#Region "Data"
    Private m_Type As LightType
    Private m_SpotExponent As Single
    Private m_SpotConeAngle As Single
    ''' <summary>
    ''' A radians copy of m_SpotConeAngle, compared with Math.Acos in the SpotCone case.
    ''' </summary>
    Private m_SpotConeAngleRad As Single
    Private m_CastShadow As Boolean
    Private m_ShadowDetail As Integer
    Private m_Visible As Boolean
    Private m_Attenuation As Boolean
    Private m_AttenuationDistance As Integer
    Private m_bRealSimulation As Boolean

    ''' <summary>
    ''' A hidden camera that renders from the light for shadow tests; it exists only while
    ''' m_CastShadow is True and is disposed by this light.
    ''' </summary>
    Private m_LightCamera As BaseCamera
    ''' <summary>
    ''' Cached from the viewport when the shadow camera is built, and used by CheckShadow to
    ''' bound-check projected points.
    ''' </summary>
    Private m_LCClipArea As ClipArea
    Private m_LCScreenSize As Point2D
    ''' <summary>
    ''' The light camera's transform, refreshed only by UpdateCameraTransformation.
    ''' </summary>
    Private m_LCTransform As Matrix4
    Private m_LCViewPort As ViewPort

    ''' <summary>
    ''' m_Value times cstPreserveEnergy; every path here that changes m_Value also refreshes this
    ''' value.
    ''' </summary>
    Private m_ValueEP As Single

    ''' <summary>
    ''' The falloff table resolution: N3DSpotExponent has cstSpotExponentRes + 1 entries, indexed by
    ''' the cosine times 10000.
    ''' </summary>
    Const cstSpotExponentRes As Integer = 10000
    ''' <summary>
    ''' Entry i holds (i / 10000) raised to m_SpotExponent. Example: with exponent 2, a cosine of
    ''' 0.5 gives index 5000 and the value 0.25.
    ''' </summary>
    Private N3DSpotExponent() As Single
    ''' <summary>
    ''' Fattore di conservazione dell'energia di radiazione PI
    ''' </summary>
    Public Const cstPreserveEnergy As Double = 3.14159265358979
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()

        ' ============================================
        modNow3D.Initialize()
        Initialize()

    End Sub
#End Region

#Region "Destructors"
    ''' <summary>
    ''' The shadow camera and viewport are disposed only on an explicit dispose but are dropped in
    ''' both cases; because of m_Disposed, repeat calls only reach the base.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not (m_Disposed) Then
            If (disposing) Then
                If Not (m_LightCamera Is Nothing) Then
                    m_LightCamera.Dispose()
                End If
                If Not (m_LCViewPort Is Nothing) Then
                    m_LCViewPort.Dispose()
                End If
            End If

            m_LightCamera = Nothing
            m_LCViewPort = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
#End Region

#Region "Operation"
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Me.Initialize()
        Catch err As System.Exception
            Throw New Exception(err)
        End Try
    End Sub

    Private Sub Initialize()
        Dim err As System.Exception

        Try
            Me.Color = ColorF.BuildByColor(Drawing.Color.FromArgb(200, 200, 0))
            Me.m_CanRenderScanline = False
            Me.Color = ColorF.BuildByColor(Drawing.Color.FromArgb(128, 128, 128))
            ' m_Value is set through its field, so m_ValueEP is refreshed by hand on the next
            ' line.
            Me.m_Value = 0.5!
            Me.m_ValueEP = CSng(Me.m_Value * cstPreserveEnergy)
            Me.m_Type = LightType.Point
            ' SpotExponent and SpotConeAngle go through their setters so the falloff table and the
            ' radians value get built; CastShadow is set as a field, so no shadow camera is made
            ' here.
            Me.SpotExponent = 2.0!
            Me.SpotConeAngle = 20.0!
            Me.m_ShadowDetail = 256
            Me.m_CastShadow = False
            Me.m_Visible = True
            Me.m_Attenuation = False
            Me.m_AttenuationDistance = 100000
            Me.m_bRealSimulation = False

        Catch err
            Throw New Exception(err)
        End Try
    End Sub
#End Region

#Region "Common Property"
    ''' <summary>
    ''' Get/set the <see cref="N3Dv1.N3DInstance.Light">light value</see> (0.0-1.0). Standard Property.
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property Value() As Single
        Get
            Return Me.m_Value
        End Get
        Set(ByVal Value As Single)
            ' No clamping is done; the value is kept as given, and its PI multiple is recomputed.
            Me.m_Value = Value
            m_ValueEP = CSng(Me.m_Value * cstPreserveEnergy)
        End Set
    End Property
    ''' <summary>
    ''' Get/set the <see cref="N3Dv1.N3DInstance.Light.LightType">light type</see>. Standard Property.
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property Type() As LightType
        Get
            Return Me.m_Type
        End Get
        Set(ByVal Value As LightType)
            If (Me.m_Type <> Value) Then
                Me.m_Type = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/set the <see cref="N3Dv1.N3DInstance.Light">light</see> exponent for spot.
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property SpotExponent() As Single
        Get
            Return Me.m_SpotExponent
        End Get
        Set(ByVal Value As Single)
            Me.m_SpotExponent = Value
            ' Each change rebuilds the whole falloff table.
            Me.Refresh_SpotExponent()
        End Set
    End Property
    ''' <summary>
    ''' Get/set the <see cref="N3Dv1.N3DInstance.Light">light</see> angle for a Spot (0.0-180.0).
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property SpotConeAngle() As Single
        Get
            Return Me.m_SpotConeAngle
        End Get
        Set(ByVal Value As Single)
            ' The angle passes through modCommons.AngleInRange before it is stored, and the
            ' radians copy is updated along with it.
            Value = CSng(modCommons.AngleInRange(Value))
            Me.m_SpotConeAngle = Value
            Me.m_SpotConeAngleRad = modCommons.Radians(Value)
        End Set
    End Property
    ''' <summary>
    '''  Get/set the <see cref="N3Dv1.N3DInstance.Light">light</see> state of shadow casting.
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property CastShadow() As Boolean
        Get
            Return Me.m_CastShadow
        End Get
        Set(ByVal Value As Boolean)

            ' Any existing camera and viewport are disposed first, so setting True again rebuilds
            ' them; ShadowDetail relies on this.
            Me.m_CastShadow = Value
            If Not (Me.m_LCViewPort Is Nothing) Then
                Me.m_LCViewPort.Dispose()
                Me.m_LCViewPort = Nothing
            End If
            If Not (Me.m_LightCamera Is Nothing) Then
                Me.m_LightCamera.Dispose()
                Me.m_LightCamera = Nothing
            End If
            If (Me.m_CastShadow) Then
                Me.m_LightCamera = New Camera
                ' The camera is kept out of rendering, selection, mouse events, saving and undo.
                With Me.m_LightCamera
                    .CanRender = False
                    .CanSelect = False
                    .CanFireEventsMouse = False
                    .HideBehindShapes = False
                    .CanSave = False
                    .EnableUndo = False
                    .Name = "LightCamera"
                    Me.m_LCViewPort = New ViewPort(Me.m_LightCamera)
                    Me.m_LCViewPort.GetBuffer = False
                    ' The viewport is a square of m_ShadowDetail pixels with no Graphics; its clip
                    ' area and screen size are cached for CheckShadow.
                    Me.m_LCViewPort.SetScreen(CType(Nothing, Drawing.Graphics), Me.m_ShadowDetail, Me.m_ShadowDetail, False)
                    Me.m_LCClipArea = Me.m_LCViewPort.ClipArea
                    Me.m_LCScreenSize = Me.m_LCViewPort.ScreenSize
                End With
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get/set the <see cref="N3Dv1.N3DInstance.Light">light</see> detail for shadow casting. 
    ''' </summary>
    <System.ComponentModel.Category("Light")> _
    Public Property ShadowDetail() As Integer
        Get
            Return Me.m_ShadowDetail
        End Get
        Set(ByVal Value As Integer)

            Dim i As Integer = Me.m_ShadowDetail
            ' Clamped to 32..4096; for example, 10000 becomes 4096 and 8 becomes 32. A real change
            ' while shadows are on rebuilds the camera at the new size.
            Me.m_ShadowDetail = Clamp(Value, 32, 4096)
            If (i <> Me.m_ShadowDetail) AndAlso (Me.m_CastShadow) Then
                Me.CastShadow = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Get the CameraLight of this light.
    ''' </summary>
    Friend ReadOnly Property LightCamera() As BaseCamera
        Get
            Return Me.m_LightCamera
        End Get
    End Property
    ''' <summary>
    ''' Get the ViewPort of management of this shadow.
    ''' </summary>
    Friend ReadOnly Property LightViewPort() As ViewPort
        Get
            Return Me.m_LCViewPort
        End Get
    End Property
#End Region

#Region "Transform To Array"
    ''' <summary>
    ''' Convert a collection of light instance in an array
    ''' </summary>
    Public Shared Function ToArray(ByVal objInstances As BaseInstances) As Light()
        ' The array is first sized for every element and then trimmed to the visible ones. If none
        ' is visible, i stays -1 and ReDim Preserve leaves an empty array; every visible element
        ' must be a Light, or DirectCast throws.
        Dim ReturnValue As Light() = New Light(objInstances.Count - 1) {}
        Dim i As Integer = -1

        For Each objInstance As BaseInstance In objInstances
            If (objInstance.Visible) Then
                i = i + 1
                ReturnValue(i) = DirectCast(objInstance, Light)
            End If
        Next

        ReDim Preserve ReturnValue(i)
        Return ReturnValue

    End Function
#End Region

#Region "Check Shadow for Internal Light"
    ''' <summary>
    ''' Returns black when the depth test marks the point as shadowed and white otherwise, as a
    ''' factor to multiply into the light colour.
    ''' </summary>
    Private Function CheckShadow(ByVal objInstance As BaseInstance, ByVal P As Point3D) As N3DColor.ColorF
        Dim Pi As Point3D
        Dim Pm As Point2D
        Dim Pk As Point3D
        Dim i As Matrix4

        ' The point is moved by the instance's origin matrix, then by the light camera transform
        ' combined with the instance's hierarchy transform, and is then projected into the light
        ' camera's screen.
        Pi = objInstance.PointOriginMatrix.VertexMultiply(P)
        i = Me.m_LCTransform * objInstance.HierarchyTransform.Transform
        Pk = i.VertexMultiply(Pi)
        Pm = Me.m_LightCamera.Get_Perspective(Pk).ToPoint2D
        ' Points that project outside the shadow viewport count as lit. Inside it, ZBuffer is read
        ' row-major at Y times width plus X, and the point is shadowed when the stored depth
        ' exceeds its depth by more than 200.
        If (Pm.X >= Me.m_LCClipArea.Left) And (Pm.X <= (Me.m_LCClipArea.Right - 1)) And (Pm.Y >= Me.m_LCClipArea.Top) And (Pm.Y <= (Me.m_LCClipArea.Down - 1)) Then
            ' ============================================
            ' 5b. Z/Buffer
            If (Me.m_LCViewPort.ZBuffer((Pm.Y * Me.m_LCScreenSize.X) + Pm.X) - 200) > Pk.Z Then
                Return New N3DColor.ColorF(0.0!, 0.0!, 0.0!)
            Else
                Return New N3DColor.ColorF(1.0!, 1.0!, 1.0!)
            End If
        Else
            Return New N3DColor.ColorF(1.0!, 1.0!, 1.0!)
        End If
    End Function
#End Region

#Region "Render"
    ''' <summary>
    ''' Copies this light's transformation into the shadow camera and caches the camera matrix for
    ''' CheckShadow; m_LightCamera must exist when this is called.
    ''' </summary>
    Friend Sub UpdateCameraTransformation()
        Me.m_LightCamera.CopyTransformation(Me)
        Me.m_LCTransform = Me.m_LightCamera.CameraTransform.Transform
    End Sub

    Friend Overrides Function Get_SurfaceLight(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
        Dim ReturnValue As N3DColor.ColorF = Nothing
        Dim L As Point3D

        ' An Infinity light uses its own direction for every point; the other types use the
        ' normalized vector from the light position to the point. The direction is also stored in
        ' the render session.
        If Me.m_Type = LightType.Infinity Then
            L = Me.m_InverseTransformedRotation
        Else
            L = r_RenderSession.P - Me.m_TransformedPosition
            L.Normalize()
        End If
        r_RenderSession.L = L

        Dim fIntensity As Single
        Select Case Me.m_Type
            Case LightType.SpotUniform
                ' The dot product of the point direction with the light direction, which is the
                ' cosine between them when both have unit length; at or below zero the point gets
                ' no light.
                fIntensity = L.X * Me.m_InverseTransformedRotation.X + L.Y * Me.m_InverseTransformedRotation.Y + L.Z * Me.m_InverseTransformedRotation.Z
                If fIntensity > 0 Then
                    If fIntensity > 1 Then fIntensity = 1
                    ' Clamped to 1 so the table index stays at most 10000. Example: a cosine of
                    ' 0.9 gives index 9000 and, with exponent 2, 0.81 times m_ValueEP.
                    fIntensity = Me.m_ValueEP * Me.N3DSpotExponent(CInt(fIntensity * cstSpotExponentRes))
                End If
            Case LightType.SpotCone
                fIntensity = L.X * Me.m_InverseTransformedRotation.X + L.Y * Me.m_InverseTransformedRotation.Y + L.Z * Me.m_InverseTransformedRotation.Z
                If fIntensity > 0 Then
                    If fIntensity > 1 Then fIntensity = 1
                    ' Only points inside the cone angle are lit. Example: with a 20° angle, a
                    ' cosine of 0.95 is about 18.2° and is lit, while 0.9 is about 25.8° and gets
                    ' no light.
                    If Math.Acos(fIntensity) < Me.m_SpotConeAngleRad Then
                        fIntensity = Me.m_ValueEP * Me.N3DSpotExponent(CInt(fIntensity * cstSpotExponentRes))
                    Else
                        fIntensity = 0
                    End If
                End If
            ' Point and Infinity lights apply no falloff here; every point gets the full
            ' m_ValueEP.
            Case LightType.Point, LightType.Infinity
                fIntensity = Me.m_ValueEP
        End Select

        ' Zero or negative intensity returns ColorF.Zero before any shadow work is done.
        If fIntensity > 0 Then
            ReturnValue = Me.m_ColorLight * fIntensity
        Else
            Return N3DColor.ColorF.Zero
        End If

        ' Shadow testing also needs the Shadow flag on the parent's parent and an existing light
        ' camera.
        If Me.m_CastShadow AndAlso Not (Me.m_Parent Is Nothing) AndAlso Not (Me.m_Parent.Parent Is Nothing) AndAlso Me.m_Parent.Parent.Shadow AndAlso Not (Me.m_LightCamera Is Nothing) Then
            ReturnValue *= Me.CheckShadow(r_RenderSession.Instance, r_RenderSession.P)
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Rebuilds all 10001 entries for the current m_SpotExponent.
    ''' </summary>
    Private Sub Refresh_SpotExponent()
        ReDim Me.N3DSpotExponent(cstSpotExponentRes)
        For i As Integer = 0 To cstSpotExponentRes
            Me.N3DSpotExponent(i) = CSng(Math.Pow(i / cstSpotExponentRes, Me.m_SpotExponent))
        Next
    End Sub
#End Region

#Region "XML"
    ''' <summary>
    ''' Registers two schema descriptions for this type: a 2.0 one that adds node and connection
    ''' inner schemas, and a 1.0 one with element, instance and base-light schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
        Dim objSchema As N3DXML.N3DSchemaType
        Dim objInnerSchema As N3DXML.N3DSchemaType

        objSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.Light", "Schemas/N3Dv1.N3DInstance.Light.v2.0.xsd", Nothing, 2.0!, "")
        objSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2.0!, "ins")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseLight", "Schemas/N3Dv1.N3DInstance.BaseLight.v2.0.xsd", Nothing, 2.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        Schemas.Add(objSchema)

        objSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.Light", "Schemas/N3Dv1.N3DInstance.Light.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1.0!, "ins")
        objSchema.InnerSchemas.Add(objInnerSchema)
        objInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseLight", "Schemas/N3Dv1.N3DInstance.BaseLight.v1.0.xsd", Nothing, 1.0!, "")
        objSchema.InnerSchemas.Add(objInnerSchema)
        Schemas.Add(objSchema)
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)

        ' Numbers are written with g_EngCultureInfo and the boolean is lower-cased, matching how
        ' ReadAttributes parses them.
        Attributes.Add(New N3DXML.N3DXMLAttribute("lighttype", Me.m_Type.ToString))
        Attributes.Add(New N3DXML.N3DXMLAttribute("spotconeangle", Me.m_SpotConeAngle.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXML.N3DXMLAttribute("spotexponent", Me.m_SpotExponent.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXML.N3DXMLAttribute("castshadow", Me.m_CastShadow.ToString(g_EngCultureInfo).ToLower))
        Attributes.Add(New N3DXML.N3DXMLAttribute("shadowdetail", Me.m_ShadowDetail.ToString(g_EngCultureInfo)))
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        ' Apart from lighttype, values are applied through the properties, so reading them also
        ' rebuilds the radians value, the falloff table and the shadow camera.
        If Not Attributes.Contains("lighttype") Then
            Me.m_Type = CType([Enum].Parse(GetType(LightType), Attributes.Read("lighttype", True)), LightType)
        End If

        Dim sValue As String
        If Not Attributes.Contains("spotconeangle") Then
            sValue = Attributes.Read("spotconeangle", False)
            If Not (sValue Is Nothing) Then
                Me.SpotConeAngle = Single.Parse(sValue, g_EngCultureInfo)
            End If
        End If
        If Not Attributes.Contains("spotexponent") Then
            sValue = Attributes.Read("spotexponent", False)
            If Not (sValue Is Nothing) Then
                Me.SpotExponent = Single.Parse(sValue, g_EngCultureInfo)
            End If
        End If
        If Not Attributes.Contains("castshadow") Then
            sValue = Attributes.Read("castshadow", False)
            If Not (sValue Is Nothing) Then
                Me.CastShadow = Boolean.Parse(sValue)
            End If
        End If
        If Not Attributes.Contains("shadowdetail") Then
            sValue = Attributes.Read("shadowdetail", False)
            If Not (sValue Is Nothing) Then
                Me.ShadowDetail = Integer.Parse(sValue)
            End If
        End If

        ' The base attributes are read after the light-specific ones. The base stores the value in
        ' m_Value, so it goes through Value again to set the intensity that lighting uses.
        MyBase.ReadAttributes(Attributes)
        Me.Value = Me.m_Value
    End Sub
#End Region

End Class
End Namespace
