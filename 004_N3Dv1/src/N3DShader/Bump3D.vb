' Produces a perturbation vector for bump shading by sampling 3D noise around the current surface
' point. It owns three helper nodes wired in a chain: RayPoint's point feeds P3DToObjSpace, whose
' output is read through m_AppoPoint3D. Noise3D's value is read through m_AppoSingle. The helpers'
' render-session and pattern inputs are exposed as this node's own inputs, and the noise settings
' are forwarded through its properties and XML attributes.
Namespace N3DShader
    Public Class Bump3D
        Inherits N3DNode.BaseNode
        Public ReadOnly Out_Point3D As New N3DNode.N3DConnection.Point3D(Me)
        Public ReadOnly NodeNoise3D As N3DNode.Noise3D
        Public ReadOnly NodeP3DToObjSpace As N3DNode.P3DToObjSpace
        Public ReadOnly NodeRayPoint As N3DNode.RayPoint
        ''' <summary>
        ''' These private connections are owned by this node and linked to helper outputs, so
        ''' GetElaboration can read those outputs.
        ''' </summary>
        Private m_AppoPoint3D As N3DNode.N3DConnection.Point3D
        Private m_AppoSingle As N3DNode.N3DConnection.Single
        Sub New()
            MyBase.New()
            NodeRayPoint = New N3DNode.RayPoint
            ' Helper nodes are marked not to save; Noise3D's settings are instead written by this
            ' node's WriteAttributes.
            NodeRayPoint.CanSave = False
            m_colInConnection.Add(NodeRayPoint.In_RenderSession, "RenderSession", True)
            NodeP3DToObjSpace = New N3DNode.P3DToObjSpace
            NodeP3DToObjSpace.CanSave = False
            NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
            m_colInConnection.Add(NodeP3DToObjSpace.In_RenderSession, "RenderSession", True)

            m_AppoPoint3D = New N3DNode.N3DConnection.Point3D(Me)
            m_AppoPoint3D.LinkedConnection = NodeP3DToObjSpace.Out_P
            NodeNoise3D = New N3DNode.Noise3D
            NodeNoise3D.CanSave = False
            m_AppoSingle = New N3DNode.N3DConnection.Single(Me)
            m_AppoSingle.LinkedConnection = NodeNoise3D.Out_Single
            ' Noise3D's pattern input is exposed directly. GetElaboration also uses its value to
            ' size the sampling step.
            m_colInConnection.Add(NodeNoise3D.In_Pattern, "Pattern", False)

            m_colOutConnection.Add(Out_Point3D, "Point3D", False)
            modNow3D.Initialize()
            Initialize()
        End Sub
        Private Sub Initialize()
            Try
                m_Name = "Bump3DShader"
            Catch ex As System.Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Resets the base state and the name; the helper nodes' settings are not reset here.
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
        ''' Disposes the helper connections, the helper nodes and the output only on the first
        ''' explicit dispose. The base runs every time.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    m_AppoPoint3D.Dispose()
                    m_AppoSingle.Dispose()
                    NodeP3DToObjSpace.Dispose()
                    NodeRayPoint.Dispose()
                    NodeNoise3D.Dispose()
                    Out_Point3D.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
        ''' <summary>
        ''' Resolution, Seed and Invert hold no state here; they read and write the Noise3D helper.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> Public Property Resolution() As Integer
            Get
                Return NodeNoise3D.Resolution
            End Get
            Set(ByVal Value As Integer)
                NodeNoise3D.Resolution = Value
            End Set
        End Property
        Public Property Seed() As Integer
            Get
                Return NodeNoise3D.Seed
            End Get
            Set(ByVal Value As Integer)
                NodeNoise3D.Seed = Value
            End Set
        End Property
        <System.ComponentModel.Category("Filters")> Public Property Invert() As Boolean
            Get
                Return NodeNoise3D.Invert
            End Get
            Set(ByVal Value As Boolean)
                NodeNoise3D.Invert = Value
            End Set
        End Property

        ''' <summary>
        ''' Takes forward differences of the noise. It samples at p, then at p shifted by v_Dist
        ''' along X, Y and Z in turn, and each difference becomes one component. Example: pattern
        ''' 0.5 gives v_Dist 0.1; noise of 0.40 at p and 0.46 at p+0.1 on X gives an X component of
        ''' 0.06.
        ''' </summary>
        Public Overrides Sub GetElaboration()
            Dim SVal As Single
            Dim v_Out_Point3D As Point3D
            v_Out_Point3D = New Point3D
            Dim p3D As Point3D = m_AppoPoint3D.GetValue
            Dim v_RenderSession As RenderSession
            Dim v_Dist As Single = CSng(NodeNoise3D.In_Pattern.GetValue * 0.2)
            ' The same In_P input is reused for all four samples, so each SetValue must come
            ' before the m_AppoSingle read it belongs to.
            NodeNoise3D.In_P.SetValue(p3D)
            SVal = m_AppoSingle.GetValue
            NodeNoise3D.In_P.SetValue(New Point3D(p3D.X + v_Dist, p3D.Y, p3D.Z))
            v_Out_Point3D.X = m_AppoSingle.GetValue - SVal
            NodeNoise3D.In_P.SetValue(New Point3D(p3D.X, p3D.Y + v_Dist, p3D.Z))
            v_Out_Point3D.Y = m_AppoSingle.GetValue - SVal
            NodeNoise3D.In_P.SetValue(New Point3D(p3D.X, p3D.Y, p3D.Z + v_Dist))
            v_Out_Point3D.Z = m_AppoSingle.GetValue - SVal
            v_RenderSession = NodeRayPoint.In_RenderSession.GetValue
            ' Without a session or instance, the method returns early and Out_Point3D keeps its
            ' previous value.
            If v_RenderSession Is Nothing Then Exit Sub
            If v_RenderSession.Instance Is Nothing Then Exit Sub
            ' Rotates the difference vector by the instance's rotation matrix before it is
            ' published.
            v_Out_Point3D = v_RenderSession.Instance.RotationTransformMatrix.VertexMultiply(v_Out_Point3D)
            Out_Point3D.SetValue(v_Out_Point3D)
        End Sub
        ''' <summary>
        ''' The v1.1 entry adds the SingleUnit inner schema; the v1.0 entry keeps only the three
        ''' common ones.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            Dim nSchema As N3DXML.N3DSchemaType
            nSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.Bump3D", "Schemas/N3Dv1.N3DShader.Bump3D.v1.1.xsd", Nothing, 1.1F, "")
            nSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)()
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleUnit", "Schemas/N3Dv1.N3DNode.SingleUnit.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(nSchema)
            'Versione Precedente 
            nSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.Bump3D", "Schemas/N3Dv1.N3DShader.Bump3D.v1.0.xsd", Nothing, 1.0F, "")
            nSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)()
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            nSchema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
            Schemas.Add(nSchema)
        End Sub

#Region "XML"
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            ' Noise3D's attributes share this node's attribute set, so on load ReadAttributes
            ' hands the same set to Noise3D before the base reads it.
            NodeNoise3D.WriteAttributes(Attributes)
        End Sub
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            NodeNoise3D.ReadAttributes(Attributes)
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region
    End Class
End Namespace
