' Computes the reflection of a direction vector about a normal and publishes it as a 3D point
' output. Initialize gives both inputs zero-vector defaults. The constructor runs it after the
' connections are registered, and Clear runs it again after the base reset. On each update
' GetElaboration reads both inputs and normalizes them. It then passes direction and normal to
' Point3D.GetVectorReflected and writes the result to the Reflection output. Dispose releases all
' three connections before the base dispose and then marks the node disposed.
Namespace N3DNode
#Region " ReflectRay "
    Public NotInheritable Class ReflectRay
        Inherits BaseNode

        Public ReadOnly Out_R As New N3DConnection.Point3D(Me)
        Public ReadOnly In_N As New N3DConnection.Point3D(Me)
        Public ReadOnly In_V As New N3DConnection.Point3D(Me)

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_R, "Reflection", False)
            Me.m_colInConnection.Add(Me.In_N, "Normal", False)
            Me.m_colInConnection.Add(Me.In_V, "Direction", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()

        End Sub
        Private Sub Initialize()
            Try
                Me.m_Name = "ReflectRay"
                ' The previous key and the current key both start equal to the name, "ReflectRay".
                Me.m_OldKey = Me.m_Name
                Me.m_strKey = Me.m_Name

                ' connessioni conm valore di default
                Me.In_N.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
                Me.In_V.SetValue(New Point3D(0.0F, 0.0F, 0.0F))
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overloads Sub Clear()
            Try
                MyBase.Clear()

                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' This node disposes its own connections, then calls the base dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The guard keeps the connections from being disposed twice if Dispose runs again,
            ' while the base dispose is still reached on every call.
            If Me.m_Disposed = False Then
                If disposing Then
                    Me.Out_R.Dispose()
                    Me.In_N.Dispose()
                    Me.In_V.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            Dim clsN As Point3D = Me.In_N.GetValue
            ' Normalizing both vectors first means only their directions feed the reflection, not
            ' their lengths.
            clsN.Normalize()

            Dim clsV As Point3D = Me.In_V.GetValue
            clsV.Normalize()

            ' Argument order matters: the direction goes first and the normal second.
            Dim pReflected As Point3D = Point3D.GetVectorReflected(clsV, clsN)
            Me.Out_R.SetValue(pReflected)
        End Sub

#End Region ' Update
#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.ReflectRay", "Schemas/N3Dv1.N3DNode.ReflectRay.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)

        End Sub

#End Region ' Data Xml
    End Class
#End Region ' ReflectRay

End Namespace
