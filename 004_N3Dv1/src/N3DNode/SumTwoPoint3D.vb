' Adds two 3D points and publishes the result as a single Point3D output. The constructor
' registers the output and two inputs, runs the shared setup, then calls Initialize, which names
' the node and places both inputs at the origin. Clear calls the base reset and then Initialize
' again. GetElaboration reads both inputs, adds the second to the first with Point3D's addition
' operator, and writes the sum. Dispose releases all three connections before the base dispose.
Namespace N3DNode
#Region " SumTwoPoint3D "
    Public NotInheritable Class SumTwoPoint3D
        Inherits BaseNode

        Public ReadOnly Out_Point3D As New N3DConnection.Point3D(Me)
        Public ReadOnly In_Point3D1 As New N3DConnection.Point3D(Me)
        Public ReadOnly In_Point3D2 As New N3DConnection.Point3D(Me)
        ' ++++++ {Start} Property ++++++
        ' ++++++ {End} Property ++++++

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_Point3D, "Point3D", False)
            Me.m_colInConnection.Add(Me.In_Point3D1, "Point3D1", False)
            Me.m_colInConnection.Add(Me.In_Point3D2, "Point3D2", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()
        End Sub

        Private Sub Initialize()
            Try
                Me.m_Name = "SumTwoPoint3D"

                ' Both inputs start at the origin, so with nothing connected the sum is the origin
                ' as well.
                Me.In_Point3D1.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                Me.In_Point3D2.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Overrides Sub Clear()
            Try
                MyBase.Clear()

                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The guard stops the connections from being disposed a second time, while the base
            ' dispose still runs on every call.
            If Me.m_Disposed = False Then
                If disposing Then
                    Me.Out_Point3D.Dispose()
                    Me.In_Point3D1.Dispose()
                    Me.In_Point3D2.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            Dim p3D1 As Point3D = Me.In_Point3D1.GetValue
            Dim p3D2 As Point3D = Me.In_Point3D2.GetValue

            Dim p3DRes As Point3D = p3D1
            ' The addition uses Point3D's own operator; nothing here scales or normalizes the
            ' result.
            p3DRes += p3D2
            Me.Out_Point3D.SetValue(p3DRes)
        End Sub

#End Region ' Update
#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Registers the node schema with the element, base node and connection schemas nested
            ' inside it.
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SumTwoPoint3D", "Schemas/N3Dv1.N3DNode.SumTwoPoint3D.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)

        End Sub

#End Region ' Data Xml

    End Class

#End Region ' SumTwoPoint3D
End Namespace
