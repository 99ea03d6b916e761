' Adds two colors and publishes the sum. Both inputs start at ColorF.Zero, set in Initialize,
' which runs from the constructor and again after the base reset in Clear. GetElaboration reads
' both inputs, adds the second to the first with ColorF's addition operator, and writes the result
' to the Color output. With both inputs left at their defaults, the output is ColorF.Zero plus
' ColorF.Zero. Dispose frees the output and both inputs before the base dispose and marks the node
' disposed.
Imports N3Dv1.N3DColor

Namespace N3DNode
#Region " SumTwoColor "
    Public NotInheritable Class SumTwoColor
        Inherits BaseNode

        Public ReadOnly Out_Color As New N3DConnection.Color(Me)
        Public ReadOnly In_Color1 As New N3DConnection.Color(Me)
        Public ReadOnly In_Color2 As New N3DConnection.Color(Me)
        ' ++++++ {Start} Property ++++++
        ' ++++++ {End} Property ++++++

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
            Me.m_colInConnection.Add(Me.In_Color1, "Color1", False)
            Me.m_colInConnection.Add(Me.In_Color2, "Color2", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()

        End Sub
        Private Sub Initialize()
            Try
                Me.m_Name = "SumTwoColor"

                ' Zero defaults mean a color wired to only one input passes through that sum with
                ' the other side contributing ColorF.Zero.
                Me.In_Color1.SetValue(ColorF.Zero)
                Me.In_Color2.SetValue(ColorF.Zero)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Declared Overrides, so a call through a BaseNode reference also runs this reset and the
        ''' zero defaults.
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
                    Me.In_Color1.Dispose()
                    Me.In_Color2.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Update "

        Overrides Sub GetElaboration()
            Dim clsColor1 As ColorF = Me.In_Color1.GetValue
            Dim clsColor2 As ColorF = Me.In_Color2.GetValue

            Dim clsOut As ColorF = clsColor1
            ' The sum uses ColorF's own addition; this method applies no clamp to the result
            ' before publishing it.
            clsOut += clsColor2

            Me.Out_Color.SetValue(clsOut)
        End Sub

#End Region ' Update
#Region " Data Xml "

        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Registers the node schema with the element, base node and connection schemas nested
            ' inside it.
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SumTwoColor", "Schemas/N3Dv1.N3DNode.SumTwoColor.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            Schemas.Add(S)

        End Sub

#End Region ' Data Xml

    End Class

#End Region ' SumTwoColor
End Namespace
