' Two composite shader nodes each build a private chain of inner nodes in their constructors and
' expose one Color output of their own. SurfaceBitmap takes the ray normal or the ray hit point,
' moves it into object or texture object space, turns it into 2D coordinates with XYZ2UV and
' samples a bitmap there. SurfaceNoise3D feeds the object-space ray point into a 3D noise node and
' converts its single value to a color. In both, the inner nodes' render-session and pattern
' inputs are re-exported as the shader's own inputs. The final color arrives on a private
' connection, and GetElaboration copies it to Out_Color. Inner nodes are marked CanSave False, and
' their settings are written as attributes of the outer node.
Imports N3Dv1.N3DNode

Namespace N3DShader
Public Class SurfaceBitmap
    Inherits BaseNode

#Region "Published and Const Variables"
    ''' <summary>
    ''' Chooses which ray vector feeds XYZ2UV: Normal uses the inverted ray normal converted to
    ''' object space, Point uses the ray hit point.
    ''' </summary>
    Public Enum MappingVectorEnum
        Normal = 0
        Point = 1
    End Enum

#End Region ''Published and Const Variables
#Region "Public Variables"
    ''' <summary>
    ''' Out_Color is the only output this class registers. The Node fields are the inner chain:
    ''' callers can reach their settings but cannot replace the nodes.
    ''' </summary>
    Public ReadOnly Out_Color As N3DConnection.Color
    Public ReadOnly NodeBitmap As N3DNode.Bitmap
    Public ReadOnly NodeXYZ2UV As N3DNode.XYZ2UV
    Public ReadOnly NodeP3DToTextureObjSpace As N3DNode.P3DToTextureObjSpace
    Public ReadOnly NodeP3DToObjSpace As N3DNode.P3DToObjSpace
    Public ReadOnly NodeRayPoint As N3DNode.RayPoint
    Public ReadOnly NodeNormalToObjSpace As N3DNode.NormalToObjSpace
    Public ReadOnly NodeRayNormal As N3DNode.RayNormal
#End Region ''Public Variables
#Region "Private Variables"
    Private m_MappingVector As MappingVectorEnum
    ''' <summary>
    ''' Private hop linked to NodeBitmap.Out_Color. GetElaboration reads it and copies the value to
    ''' Out_Color.
    ''' </summary>
    Private m_AppoColor As N3DConnection.Color
#End Region ''Private Variables
#Region "Public Properties"
    Overridable Property MappingVector() As MappingVectorEnum
        Get
            Return m_MappingVector
        End Get
        Set(ByVal Value As MappingVectorEnum)
            ' The value is stored before rewiring because the MappingType setter consults
            ' m_MappingVector to decide whether it must rewire too.
            m_MappingVector = Value
            Select Case m_MappingVector
                Case MappingVectorEnum.Normal
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeNormalToObjSpace.Out_N
                Case MappingVectorEnum.Point
                    ' Cylindrical and Planar mappings take the point in texture object space;
                    ' every other mapping type takes the plain object-space point. For example,
                    ' Planar with Point links P3DToTextureObjSpace.Out_P into XYZ2UV.
                    If NodeXYZ2UV.MappingType = N3DNode.XYZ2UV.MappingEnum.Cylindrical Or NodeXYZ2UV.MappingType = N3DNode.XYZ2UV.MappingEnum.Planar Then
                        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
                    Else
                        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
                    End If
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Changing the mapping type rewires XYZ2UV only while MappingVector is Point. Under Normal the
    ''' normal stays linked whatever the type. This setter repeats the point-source rule of
    ''' MappingVector, so the two must be changed together.
    ''' </summary>
    Overridable Property MappingType() As N3DNode.XYZ2UV.MappingEnum
        Get
            Return NodeXYZ2UV.MappingType
        End Get
        Set(ByVal Value As N3DNode.XYZ2UV.MappingEnum)
            NodeXYZ2UV.MappingType = Value
            If m_MappingVector = MappingVectorEnum.Point Then
                If NodeXYZ2UV.MappingType = N3DNode.XYZ2UV.MappingEnum.Cylindrical Or NodeXYZ2UV.MappingType = N3DNode.XYZ2UV.MappingEnum.Planar Then
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
                Else
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Bifilter, Exposure, Gamma and FileName pass straight through to the inner bitmap node; this
    ''' class keeps no copy of them.
    ''' </summary>
    Property Bifilter() As Boolean
        Get
            Return NodeBitmap.Bifilter
        End Get
        Set(ByVal Value As Boolean)
            NodeBitmap.Bifilter = Value
        End Set
    End Property
    Property Exposure() As Single
        Get
            Return NodeBitmap.Exposure
        End Get
        Set(ByVal Value As Single)
            NodeBitmap.Exposure = Value
        End Set
    End Property
    Property Gamma() As Single
        Get
            Return NodeBitmap.Gamma
        End Get
        Set(ByVal Value As Single)
            NodeBitmap.Gamma = Value
        End Set
    End Property
    ''' <summary>
    ''' The Editor attribute makes property grids open the BMP file-name editor for this value.
    ''' </summary>
    <System.ComponentModel.Editor(GetType(AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))> Property FileName() As String
        Get
            Return NodeBitmap.FileName
        End Get
        Set(ByVal Value As String)
            NodeBitmap.FileName = Value
        End Set
    End Property
#End Region ''Public Properties
#Region "Constructors"
    ''' <summary>
    ''' Builds the chain from upstream to downstream, so each LinkedConnection target already exists
    ''' when it is assigned. The normal is inverted at its source. Four RenderSession inputs are
    ''' added under the same name "RenderSession", and XYZ2UV's pattern input is added as "Pattern".
    ''' The bitmap node gets no external input. Each inner node is set to CanSave False, and its
    ''' settings are written through this node's WriteAttributes.
    ''' </summary>
    Public Sub New()
        NodeRayNormal = New N3DNode.RayNormal
        NodeRayNormal.CanSave = False
        NodeRayNormal.Invert = True
        m_colInConnection.Add(NodeRayNormal.In_RenderSession, "RenderSession", True)
        NodeNormalToObjSpace = New N3DNode.NormalToObjSpace
        NodeNormalToObjSpace.CanSave = False
        NodeNormalToObjSpace.In_N.LinkedConnection = NodeRayNormal.Out_N
        m_colInConnection.Add(NodeNormalToObjSpace.In_RenderSession, "RenderSession", True)
        NodeRayPoint = New N3DNode.RayPoint
        NodeRayPoint.CanSave = False
        m_colInConnection.Add(NodeRayPoint.In_RenderSession, "RenderSession", True)
        NodeP3DToObjSpace = New N3DNode.P3DToObjSpace
        NodeP3DToObjSpace.CanSave = False
        NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
        m_colInConnection.Add(NodeP3DToObjSpace.In_RenderSession, "RenderSession", True)
        NodeP3DToTextureObjSpace = New N3DNode.P3DToTextureObjSpace
        NodeP3DToTextureObjSpace.CanSave = False
        NodeP3DToTextureObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
        m_colInConnection.Add(NodeP3DToTextureObjSpace.In_RenderSession, "RenderSession", True)
        NodeXYZ2UV = New N3DNode.XYZ2UV
        NodeXYZ2UV.CanSave = False
        m_colInConnection.Add(NodeXYZ2UV.In_Pattern, "Pattern", False)
        NodeBitmap = New N3DNode.Bitmap
        NodeBitmap.CanSave = False
        NodeBitmap.In_Point.LinkedConnection = NodeXYZ2UV.Out_PointF2D
        m_AppoColor = New N3DConnection.Color(Me)
        m_AppoColor.LinkedConnection = NodeBitmap.Out_Color
        Out_Color = New N3DConnection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color", False)
        modNow3D.Initialize()
        ' Initialize runs last because setting MappingVector links XYZ2UV to nodes created above.
        Initialize()
    End Sub
#End Region ''Constructors
#Region "Initializers"
    ''' <summary>
    ''' Sets the display name and the default Point mapping vector. Any failure is rewrapped as
    ''' N3DException.Exception.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "SurfaceBitmap"
            MappingVector = MappingVectorEnum.Point
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the base state, then reapplies the defaults, which also relinks XYZ2UV to the point
    ''' source. Because it is declared Shadows, a call through a BaseNode reference runs only the
    ''' base Clear.
    ''' </summary>
    Public Overridable Shadows Sub Clear()
        Try
            MyBase.Clear()
            Me.Initialize()

        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
#End Region ''Initializers
#Region "Disposer"
    ''' <summary>
    ''' The inner nodes and both color connections are disposed only when disposing is True. The
    ''' base is always called, and m_Disposed is set afterwards, so later calls skip the inner
    ''' disposal.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                NodeBitmap.Dispose()
                NodeXYZ2UV.Dispose()
                NodeP3DToTextureObjSpace.Dispose()
                NodeNormalToObjSpace.Dispose()
                NodeP3DToObjSpace.Dispose()
                NodeRayPoint.Dispose()
                NodeRayNormal.Dispose()
                Out_Color.Dispose()
                m_AppoColor.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
#End Region ''Disposer

#Region "Other Methods of the Current Class"
    ''' <summary>
    ''' Copies the bitmap's color, read through m_AppoColor, to the public output. Nodes downstream
    ''' see the inner chain only through this copy.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Dim temp As N3DColor.ColorF
        temp = m_AppoColor.GetValue()
        Call Out_Color.SetValue(temp)
    End Sub
#Region "Schemas and XML Management"
    ''' <summary>
    ''' Registers version 1.1 and then version 1.0 of this shader's schema, each with the same three
    ''' inner schemas. Only the 1.1 entry passes its version number, 1.1, explicitly.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim s As N3DXML.N3DSchemaType
        s = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", _
                                     "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.1.xsd", , 1.1)
        s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , , "bn"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(s)
        s = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", _
                                        "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.0.xsd")
        s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", , , "bn"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(s)
    End Sub
    ''' <summary>
    ''' Ignores the incoming tag values. This node is always written as an n3dnode element with
    ''' prefix bn in the BaseNode namespace, with xsi type nt:n3dsurfacebmp, and True is passed to
    ''' the base.
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        Dim MainElementTag, MainElementPrefix, MainElementNS, XSITypeValue, XSITypePrefix As String
        MainElementTag = "n3dnode"
        MainElementPrefix = "bn"
        MainElementNS = GetType(N3DNode.BaseNode).ToString
        XSITypeValue = "nt:n3dsurfacebmp"
        XSITypePrefix = "nt"
        MyBase.SetWriterMainTag(MainElementTag, MainElementPrefix, MainElementNS, XSITypeValue, XSITypePrefix, True)
    End Sub
    ''' <summary>
    ''' Bitmap and XYZ2UV settings go into the same attribute collection as this node's, so their
    ''' names share one space with mappingvector and the base attributes. The mapping vector is
    ''' stored by its enum name, for example "Point".
    ''' </summary>
    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        NodeBitmap.WriteAttributes(Attributes)
        NodeXYZ2UV.WriteAttributes(Attributes)
        Try
            If Not IsNothing(Me.MappingVector) Then Attributes.Add(New N3DXML.N3DXMLAttribute("mappingvector", CType(m_MappingVector, MappingVectorEnum).ToString))
        Catch ex As System.NotSupportedException
        End Try
        MyBase.WriteAttributes(Attributes)
    End Sub
    ''' <summary>
    ''' mappingvector is applied after XYZ2UV has read its attributes, so the setter's rewiring sees
    ''' the restored mapping type. A missing attribute keeps the current vector. Text that is not an
    ''' enum name makes Enum.Parse throw; "Point" parses to 1, which is MappingVectorEnum.Point.
    ''' </summary>
    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        NodeBitmap.ReadAttributes(Attributes)
        NodeXYZ2UV.ReadAttributes(Attributes)
        Dim mappingVectorText As String = Attributes.Read("mappingvector", False)
        If Not mappingVectorText Is Nothing Then Me.MappingVector = CInt([Enum].Parse(GetType(MappingVectorEnum), mappingVectorText))
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region ''Schemas and XML Management
#End Region ''Methods of the Current Class
End Class

''' <summary>
''' Noise variant of the chain: ray point, then object space, then Noise3D, whose single value
''' becomes a color.
''' </summary>
Public Class SurfaceNoise3D
    Inherits BaseNode
#Region "Public Variables"
    Public ReadOnly Out_Color As N3DConnection.Color
    Public ReadOnly NodeSingleToColor As N3DNode.SingleToColor
    Public ReadOnly NodeNoise3D As N3DNode.Noise3D
    Public ReadOnly NodeP3DToObjSpace As N3DNode.P3DToObjSpace
    Public ReadOnly NodeRayPoint As N3DNode.RayPoint
#End Region ''Public Variables
#Region "Private Variables"
    Private m_AppoColor As N3DConnection.Color
#End Region ''Private Variables

#Region "Constructors"
    ''' <summary>
    ''' Links are made upstream first. Two RenderSession inputs and the noise pattern input are
    ''' exported, and SingleToColor's output reaches Out_Color only through m_AppoColor.
    ''' </summary>
    Public Sub New()
        NodeRayPoint = New N3DNode.RayPoint
        NodeRayPoint.CanSave = False
        m_colInConnection.Add(NodeRayPoint.In_RenderSession, "RenderSession", True)
        NodeP3DToObjSpace = New N3DNode.P3DToObjSpace
        NodeP3DToObjSpace.CanSave = False
        NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
        m_colInConnection.Add(NodeP3DToObjSpace.In_RenderSession, "RenderSession", True)
        NodeNoise3D = New N3DNode.Noise3D
        NodeNoise3D.CanSave = False
        NodeNoise3D.In_P.LinkedConnection = NodeP3DToObjSpace.Out_P
        NodeSingleToColor = New N3DNode.SingleToColor
        NodeSingleToColor.CanSave = False
        NodeSingleToColor.In_Single.LinkedConnection = NodeNoise3D.Out_Single
        m_colInConnection.Add(NodeNoise3D.In_Pattern, "Pattern", False)
        m_AppoColor = New N3DConnection.Color(Me)
        m_AppoColor.LinkedConnection = NodeSingleToColor.Out_Color
        Out_Color = New N3DConnection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color", False)
        modNow3D.Initialize()
        Initialize()
    End Sub

#End Region ''Constructors
#Region "Initializers"

    ''' <summary>
    ''' Only sets the display name; this shader has no mapping choice to restore.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "SurfaceNoise3DShader"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    Public Overridable Shadows Sub Clear()
        Try
            MyBase.Clear()
            Me.Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
#End Region ''Initializers

    ''' <summary>
    ''' Disposes the inner nodes and connections only when disposing is True, then always calls the
    ''' base and marks the node disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                Out_Color.Dispose()
                NodeP3DToObjSpace.Dispose()
                NodeSingleToColor.Dispose()
                NodeNoise3D.Dispose()
                NodeRayPoint.Dispose()
                m_AppoColor.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Browsable False hides Resolution from property grids while it still forwards to the noise
    ''' node. Seed and Invert forward the same way, and Invert is grouped under Filters.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> Public Property Resolution() As Integer
        Get
            Return NodeNoise3D.Resolution
        End Get
        Set(ByVal Value As Integer)
            NodeNoise3D.Resolution = Value
        End Set
    End Property
    Property Seed() As Integer
        Get
            Return NodeNoise3D.Seed
        End Get
        Set(ByVal Value As Integer)
            NodeNoise3D.Seed = Value
        End Set
    End Property
    <System.ComponentModel.Category("Filters")> Property Invert() As Boolean
        Get
            Return NodeNoise3D.Invert
        End Get
        Set(ByVal Value As Boolean)
            NodeNoise3D.Invert = Value
        End Set
    End Property
#Region "Other Methods of the Current Class"
    ''' <summary>
    ''' Publishes the converted noise color on the public output; the inner chain is reached only
    ''' through this copy.
    ''' </summary>
    Public Overrides Sub GetElaboration()
        Out_Color.SetValue(m_AppoColor.GetValue())
    End Sub
#Region "Schemas and XML Management"
    ''' <summary>
    ''' The 1.1 entry adds the SingleUnit inner schema that the 1.0 entry lacks. Both entries are
    ''' registered under the N3DShader.Noise3D name, with 1.1 first.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim s As N3DXML.N3DSchemaType
        s = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.Noise3D", _
                                     "Schemas/N3Dv1.N3DShader.Noise3D.v1.1.xsd", , 1.1)
        s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleUnit", _
                                    "Schemas/N3Dv1.N3DNode.SingleUnit.v1.0.xsd"))
        Schemas.Add(s)
        s = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.Noise3D", _
                                        "Schemas/N3Dv1.N3DShader.Noise3D.v1.0.xsd")
        s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
        s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
        Schemas.Add(s)
    End Sub

    ''' <summary>
    ''' Writes the base attributes before the noise node's, while ReadAttributes reads the noise
    ''' node first. Both share one attribute collection.
    ''' </summary>
    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        NodeNoise3D.WriteAttributes(Attributes)
    End Sub
    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        NodeNoise3D.ReadAttributes(Attributes)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region ''Schemas and XML Management
#End Region ''Methods of the Current Class
End Class

End Namespace
