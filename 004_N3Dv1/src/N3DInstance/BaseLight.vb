' Base class for scene lights: it holds an intensity and a light color, draws itself with a light
' glyph, and saves and loads both values as XML attributes. The constructor and Clear both run
' Initialize, so a cleared light ends up with the same defaults as a new one. The Color property
' shadows the inherited instance color and caches the light color's average in m_sBN. SetSchemas
' registers version 2.0 and version 1.0, and each subclass must supply Get_SurfaceLight for
' rendering.
Imports N3Dv1.N3DCollection
Imports N3Dv1.N3DException
Imports N3Dv1.N3DShape
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DUndo
Imports N3Dv1.N3DXML

Namespace N3DInstance

''' <summary>
''' Base class for Light
''' </summary>
''' <remarks></remarks>
<FileSchema("N3Dv1.N3DXML.Light")>
Public MustInherit Class BaseLight
    Inherits BaseInstance

    ''' <summary>
    ''' Each concrete light type works out a ColorF from the render session, which is passed by
    ''' reference.
    ''' </summary>
    Friend MustOverride Function Get_SurfaceLight(ByRef r_RenderSession As RenderSession) As ColorF

    Sub New()
        MyBase.New()

        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            ' The light glyph is attached as the instance's shape without a node connection, in
            ' the same way the camera attaches its own glyph.
            Call SetShapeNoConnection(New N3DShape.Light)
            ' This sets the inherited instance color, which is the color of the glyph. It is kept
            ' apart from the shadowed Color below, which holds the color the light emits.
            MyBase.Color = New ColorF(200.0F, 200.0F, 0)

            ' The light glyph is flagged so it is not drawn by the scanline renderer.
            m_CanRenderScanline = False

            ' Color
            Me.Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 128))

            ' Light
            m_Value = 0.5F

        Catch ex As System.Exception
            ' Any failure during setup reaches the caller wrapped in the engine's own exception
            ' type.
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            ' The base reset runs first, and the light defaults are then applied on top of it.
            Call Initialize()

        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    'Dispose the instance when the application call the RootInstances.Clear()
    Protected Overrides Sub Dispose(ByVal [disposing] As Boolean)
        If Not m_Disposed Then
        End If
        MyBase.Dispose([disposing])

        m_Disposed = True
    End Sub

    ' Variabili protette
    ' Colori della luce

    Protected m_Value As Single 'Intensità luminosa della luce(Single)
    Protected m_ColorLight As ColorF 'Colore della luce(Single)
    ''' <summary>
    ''' m_sBN holds the average of m_ColorLight. Only the Color setter refreshes it, so assign the
    ''' light color through that setter to keep the two values in step.
    ''' </summary>
    Protected m_sBN As Single

    <System.ComponentModel.Category("Light")> _
    Public Property Value() As Single
        Get
            Return m_Value
        End Get
        Set(ByVal Value As Single)
            m_Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Because this property is declared Shadows, code that holds a BaseInstance reference reaches
    ''' the glyph color rather than this light color.
    ''' </summary>
    Public Shadows Property Color() As ColorF
        Get
            Return m_ColorLight
        End Get
        Set(ByVal Value As ColorF)
            m_ColorLight = Value
            m_sBN = Value.Average
        End Set
    End Property

    ''' <summary>
    ''' The light's file type pairs the global Light schema with the core N3DXML schema.
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
        Dim iType As N3DSchemaType
        Dim iFileType As N3DFileType

        ' Definition of global xml schema
        iType = New N3DSchemaType("N3Dv1.N3DXML.Light", _
                                "Schemas/N3Dv1.N3DXML.Light.xsd", Nothing, 1.0F, "")
        iType.InnerSchemas = New List(Of N3DSchemaType)
        iType.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DXML", _
                                                "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0F, ""))
        iFileType = New N3DFileType(iType, "N3Dv1.N3DInstance.BaseLight")

        Return iFileType
    End Function

    ''' <summary>
    ''' Versions are added newest first. Version 2.0 adds the node and connection schemas to
    ''' BaseInstance v2.0, while 1.0 lists only the element schema and BaseInstance v1.0.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim v_Schema As N3DSchemaType

        ' Version 2.0
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseLight", _
                                               "Schemas/N3Dv1.N3DInstance.BaseLight.v2.0.xsd", Nothing, _
                                               2.0F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                              "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                              "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, _
                                              2.0F, "ins"))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                    "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", _
                                                "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", _
                                                "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                                "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))

        Schemas.Add(v_Schema)


        ' Version 1.0
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseLight", _
                                               "Schemas/N3Dv1.N3DInstance.BaseLight.v1.0.xsd", Nothing, 1.0F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                              "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                              "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1.0F, "ins"))

        Schemas.Add(v_Schema)

    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)

        ' The base attributes are written first. The numbers are formatted with g_EngCultureInfo
        ' so that ReadAttributes can parse them back whatever the machine's culture is.
        Attributes.Add(New N3DXMLAttribute("value", m_Value.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("color", m_ColorLight.ToString(g_EngCultureInfo)))

    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        If Not Attributes.Contains("value") Then
            ' This parses with the same culture that WriteAttributes uses.
            m_Value = Single.Parse(Attributes.Read("value", True), g_EngCultureInfo)
        End If

        If Not Attributes.Contains("color") Then
            m_ColorLight = m_ColorLight.Parse(Attributes.Read("color", True))
        End If

        ' The light's own attributes are handled before the base instance reads its attributes.
        MyBase.ReadAttributes(Attributes)
    End Sub

End Class
End Namespace
