' Maps a 2D point to a color as a test pattern. The point's X becomes the first color component, Y
' the second, and the third is fixed at 0. The constructor registers the Color output and the
' Point input, runs the shared setup, then Initialize sets the name and an origin default. Clear
' repeats Initialize after the base reset. GetElaboration reads the input, converts it through
' Get_EnvironmentTestColor, and writes the color out.
Imports N3Dv1.N3DColor

Namespace N3DNode
#Region " TestEnvironment "
    Public NotInheritable Class TestEnvironment
        Inherits BaseNode

        Public ReadOnly Out_Color As New N3DConnection.Color(Me)
        Public ReadOnly In_PointF2D As New N3DConnection.PointF2D(Me)

        ' ++++++ {Start} Property ++++++
        ' ++++++ {End} Property ++++++

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
            Me.m_colInConnection.Add(Me.In_PointF2D, "Point", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()

        End Sub
        Private Sub Initialize()
            Try
                ' module logic
                Me.m_Name = "TestEnvironment"

                'connessioni
                Me.In_PointF2D.SetValue(New PointF2D(0.0F, 0.0F))
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Declared Overrides, so a reset through a BaseNode reference also restores the origin
        ''' default.
        ''' </summary>
        Overrides Sub Clear()
            Try
                MyBase.Clear()

                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing Then
                    Me.Out_Color.Dispose()
                    Me.In_PointF2D.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            Dim point As PointF2D = Me.In_PointF2D.GetValue

            Dim clsColor As ColorF = Me.Get_EnvironmentTestColor(point)

            Me.Out_Color.SetValue(clsColor)

        End Sub
        ''' <summary>
        ''' pUV is passed ByRef but only read, so the caller's point is never changed.
        ''' </summary>
        Private Function Get_EnvironmentTestColor(ByRef pUV As PointF2D) As ColorF
            ' Example: the point (0.25, 0.75) produces ColorF(0.25, 0.75, 0.0), with no scaling or
            ' clamping here.
            Dim clsColor As New ColorF(pUV.X, pUV.Y, 0.0F)
            Return clsColor
        End Function

#End Region ' Update

#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Registers the node schema with the element, base node and connection schemas nested
            ' inside it.
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.TestEnvironment", "Schemas/N3Dv1.N3DNode.TestEnvironment.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)

        End Sub

#End Region ' Data Xml
    End Class
#End Region ' TestEnvironment
End Namespace
