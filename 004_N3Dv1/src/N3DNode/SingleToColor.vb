' Turns a single-precision number into a color for the node graph. The constructor registers the
' Color output and the Single input, runs the shared setup, then calls Initialize, which names the
' node and sets the input to 0. Clear resets through the base and calls Initialize again, so the
' input returns to 0. GetElaboration builds a ColorF from the input value through its one-argument
' constructor and writes it to the output. Dispose frees both connections before the base dispose.
Imports N3Dv1.N3DColor

Namespace N3DNode
#Region " SingleToColor "
    Public NotInheritable Class SingleToColor
        Inherits BaseNode

        Public ReadOnly Out_Color As New N3DConnection.Color(Me)
        Public ReadOnly In_Single As New N3DConnection.Single(Me)

        ' ++++++ {Start} Property ++++++
        ' ++++++ {End} Property ++++++

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
            Me.m_colInConnection.Add(Me.In_Single, "Single", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()

        End Sub
        Private Sub Initialize()
            Try
                Me.m_Name = "SingleToColor"

                ' Starting at 0 gives the node a defined input before anything is connected to it.
                Me.In_Single.SetValue(0.0F)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Declared Overrides rather than Overloads, so a call through a BaseNode reference reaches
        ''' this Clear as well.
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
                    Me.In_Single.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            Dim fValue As Single = Me.In_Single.GetValue
            ' The single value is handed to ColorF unchanged; this method applies no clamping of
            ' its own.
            Dim clsColor As New ColorF(fValue)
            Me.Out_Color.SetValue(clsColor)
        End Sub

#End Region ' Update
#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Registers the node schema with the element, base node and connection schemas nested
            ' inside it.
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleToColor", "Schemas/N3Dv1.N3DNode.SingleToColor.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)

        End Sub

#End Region ' Data Xml

    End Class

#End Region ' SingleToColor
End Namespace
