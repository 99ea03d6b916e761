' Exposes a value taken from the render session's V as a Point3D output. Each GetElaboration call
' reads the session from In_RenderSession and copies its V to Out_P, and it does nothing when no
' session is connected.
Imports N3Dv1.N3DNode.N3DConnection

Namespace N3DNode

    Public NotInheritable Class RayDirection
        Inherits BaseNode

#Region "Connection"

        ''' <summary>
        ''' Registered in the constructor under the name "RenderSession". It supplies the V value
        ''' that GetElaboration copies to the output.
        ''' </summary>
        Public ReadOnly In_RenderSession As New N3DConnection.RenderSession(Me)

#End Region

#Region "Connection"

        Public ReadOnly Out_P As N3DConnection.Point3D

#End Region

#Region "Initialize"

        Public Sub New()

            Me.m_colInConnection.Add(In_RenderSession, "RenderSession", True)

            Out_P = New N3DConnection.Point3D(Me)
            ' Exposed to other nodes under the name "Point".
            Me.m_colOutConnection.Add(Out_P, "Point", False)

            modNow3D.Initialize()

            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                m_Name = "RayDirection"

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Clear"

        ''' <summary>
        ''' Declared Overloads rather than Overrides. It resets the base node and then restores the
        ''' node name.
        ''' </summary>
        Public Overloads Sub Clear()

            Try

                MyBase.Clear()

                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Dispose"

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not Me.m_Disposed Then

                If disposing Then

                    'Elimino tutte le connessioni 

                    Me.In_RenderSession.Dispose()
                    Me.Out_P.Dispose()

                End If

                'qua dispongo le variabili. Se sono di tipo ux oggetto chiamo il dispose dell'oggetto, altrimenti le setto a nothing

                'chiamo il dispose della mybase..

            End If

            MyBase.Dispose(disposing)

            Me.m_Disposed = True

        End Sub

#End Region

#Region "Function"

        'Elaborazione del Nodo
        Public Overrides Sub GetElaboration()

            Dim iRSession As RenderSession = Me.In_RenderSession.GetValue
            Dim iPoint3D As Point3D

            ' With no session, Out_P keeps whatever value it held before.
            If iRSession Is Nothing Then Exit Sub

            ' The value is copied as it is, with no normalising or sign change.
            iPoint3D = iRSession.V

            Me.Out_P.SetValue(iPoint3D)

        End Sub

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            Dim s As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.RayDirection", "Schemas/N3Dv1.N3DNode.RayDirection.v1.0.xsd", Nothing, 1.0F, "")
            s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(s)

        End Sub

#End Region

    End Class

End Namespace
