' Exposes the point held by a render session as a node output, so other nodes in the graph can
' read it. The constructor registers one input and one output under their labels, runs the shared
' module setup, then runs the private Initialize. Clear runs Initialize again after the base
' reset. GetElaboration pulls the session from the input and copies its P into the output. When no
' session is connected, it leaves the output as it was.
Namespace N3DNode

#Region " RayPoint "
    Public NotInheritable Class RayPoint
        Inherits BaseNode

        Public ReadOnly In_RenderSession As New N3DConnection.RenderSession(Me)
        Public ReadOnly Out_P As New N3DConnection.Point3D(Me)
        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colInConnection.Add(Me.In_RenderSession, "RenderSession", True)
            Me.m_colOutConnection.Add(Me.Out_P, "Point", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Initialize()

        End Sub

        Private Sub Initialize()
            Try
                ' module logic
                Me.m_Name = "RayPoint"
            Catch ex As Exception
                ' Any failure is rewrapped in the engine's own exception type, so callers of the
                ' constructor and Clear see one exception kind.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Overloads Sub Clear()
            Try
                MyBase.Clear()

                ' Initialize runs after the base Clear, so the name it sets is the one the node
                ' ends up with.
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing Then
                    Call Me.In_RenderSession.Dispose()
                    Call Me.Out_P.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            ' -> Value from Connections
            Dim RenderSession As RenderSession = Me.In_RenderSession.GetValue()
            ' Without a session there is no point to read, and the output keeps whatever value it
            ' held before this update.
            If RenderSession Is Nothing Then Exit Sub

            ' -> Module Logic <- 
            Dim Point As Point3D = RenderSession.P

            ' -> Value to Connections
            Me.Out_P.SetValue(Point)


        End Sub

#End Region ' Update
#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Registers this node's own schema, with the element, base node and connection schemas
            ' nested inside it so they are listed together.
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.RayPoint", "Schemas/N3Dv1.N3DNode.RayPoint.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)
        End Sub

#End Region ' Data Xml

    End Class
#End Region ' RayPoint

End Namespace
