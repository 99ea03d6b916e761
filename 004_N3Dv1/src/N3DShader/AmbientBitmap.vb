Namespace N3DShader
    ''' <summary>
    ''' Lights from a probe image. The ray direction is taken to world space and looked up by an
    ''' internal ProbeToIrradiance node.
    ''' </summary>
    Public Class AmbientBitmap
        Inherits N3Dv1.N3DNode.BaseNode
        ''' <summary>
        ''' The node's only output, registered under the name "Color". It is never linked to
        ''' anything internally; GetElaboration sets its value.
        ''' </summary>
        Public ReadOnly Out_Color As New N3DNode.N3DConnection.Color(Me)
        Public ReadOnly NodeProbeToIrradiance As N3DNode.ProbeToIrradiance
        Public ReadOnly NodeP3DToWorldSpace As N3DNode.P3DToWorldSpace
        Public ReadOnly NodeRayDirection As N3DNode.RayDirection
        ''' <summary>
        ''' This connection is added to neither the input nor the output collection, so other nodes
        ''' cannot see it. Its only job is to read the probe node's output inside this class.
        ''' </summary>
        Private m_AppoColor As N3DNode.N3DConnection.Color
        Sub New()
            MyBase.New()
            NodeP3DToWorldSpace = New N3DNode.P3DToWorldSpace
            ' Internal nodes are not saved on their own. The probe settings travel through this
            ' node's WriteAttributes and ReadAttributes.
            NodeP3DToWorldSpace.CanSave = False
            ' Both internal nodes register their RenderSession input under the same name.
            m_colInConnection.Add(NodeP3DToWorldSpace.In_RenderSession, "RenderSession", True)
            ' RayDirection is the start of the internal chain. It feeds its Out_P into the
            ' world-space conversion set up just below.
            NodeRayDirection = New N3DNode.RayDirection
            NodeRayDirection.CanSave = False
            m_colInConnection.Add(NodeRayDirection.In_RenderSession, "RenderSession", True)
            ' The full chain runs RayDirection.Out_P, then P3DToWorldSpace, then
            ' ProbeToIrradiance.In_Point, then ProbeToIrradiance.Out_Color, and finally
            ' m_AppoColor. Any change to one link must keep this order.
            NodeP3DToWorldSpace.In_P.LinkedConnection = NodeRayDirection.Out_P
            NodeProbeToIrradiance = New N3DNode.ProbeToIrradiance
            NodeProbeToIrradiance.CanSave = False
            ' The probe node looks up irradiance at the point given by the world-space output.
            NodeProbeToIrradiance.In_Point.LinkedConnection = NodeP3DToWorldSpace.Out_P
            m_AppoColor = New N3DNode.N3DConnection.Color(Me)
            ' This private connection ends the chain. GetElaboration reads the colour through it
            ' and copies it to Out_Color.
            m_AppoColor.LinkedConnection = NodeProbeToIrradiance.Out_Color
            m_colOutConnection.Add(Out_Color, "Color", False)
            modNow3D.Initialize()
            Initialize()
        End Sub
        ''' <summary>
        ''' Any failure is wrapped in N3DException.Exception. Clear calls this again after
        ''' MyBase.Clear, so the name is set again after the base reset.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_Name = "AmbientBitmap"
            Catch ex As System.Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Clear resets only the base state and the name. The probe settings live in
        ''' NodeProbeToIrradiance and are not touched here.
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' The three internal nodes are disposed only on the first call and only when disposing is
        ''' True. m_Disposed is set after the base call, so a second call skips them.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    NodeProbeToIrradiance.Dispose()
                    NodeP3DToWorldSpace.Dispose()
                    NodeRayDirection.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
        ''' <summary>
        ''' Exposure, Gamma and FileName are stored only in the internal probe node.
        ''' </summary>
        Public Property Exposure() As Single
            Get
                Return NodeProbeToIrradiance.Exposure
            End Get
            Set(ByVal Value As Single)
                NodeProbeToIrradiance.Exposure = Value
            End Set
        End Property
        Public Property Gamma() As Single
            Get
                Return NodeProbeToIrradiance.Gamma
            End Get
            Set(ByVal Value As Single)
                NodeProbeToIrradiance.Gamma = Value
            End Set
        End Property
        <System.ComponentModel.Description("Probe FileName"), System.ComponentModel.Editor(GetType(N3Dv1.AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))> Public Property FileName() As String
            Get
                Return NodeProbeToIrradiance.FileName
            End Get
            Set(ByVal Value As String)
                NodeProbeToIrradiance.FileName = Value
            End Set
        End Property
        ''' <summary>
        ''' GetValue on the private connection returns the colour linked from the probe node's
        ''' Out_Color. That value is then published on the public output unchanged.
        ''' </summary>
        Public Overrides Sub GetElaboration()
            Dim mColor As N3DColor.ColorF
            mColor = m_AppoColor.GetValue
            Out_Color.SetValue(mColor)
        End Sub
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            Dim nSchema As N3DXML.N3DSchemaType
            ' This declares the node's own schema at version 1.0. The inner schemas added below
            ' list the element, base node and connection schemas that it builds on.
            nSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.AmbientBitmap", "Schemas/N3Dv1.N3DShader.AmbientBitmap.v1.0.xsd", Nothing, 1.0F, "")
            nSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)()
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(nSchema)
        End Sub
#Region "XML"
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            ' The probe attributes go before the base ones, and ReadAttributes keeps the same
            ' order.
            NodeProbeToIrradiance.WriteAttributes(Attributes)
            MyBase.WriteAttributes(Attributes)
        End Sub
        ''' <summary>
        ''' The internal nodes have CanSave off, so this call is the only way a loaded node gets
        ''' back its Exposure, Gamma and FileName.
        ''' </summary>
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            ' The same ByRef attribute set goes to both calls, so the probe node and the base node
            ' read from one set.
            NodeProbeToIrradiance.ReadAttributes(Attributes)
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region
    End Class
End Namespace
