' Passes a single-precision input straight through to the SingleUnit output, so the base class's
' clamping and optional inversion apply to it. The base constructor registers Out_Single first.
' This constructor then adds the Single input, and Initialize sets the name and a zero input.
' GetElaborationUnit copies the input into Out_Single, and SingleUnit.GetElaboration then clamps
' that value and may invert it. Its schema list adds the SingleUnit schema to the three the other
' nodes list.
Namespace N3DNode
#Region " Single To Single Unit "

    Public NotInheritable Class SingleToSingleUnit
        Inherits SingleUnit

        ' ++++++ {Start} Property ++++++
        Public ReadOnly In_Single As New N3DConnection.Single(Me)

        ' ++++++ {End} Property ++++++
        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colInConnection.Add(Me.In_Single, "Single", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()
        End Sub
        Private Sub Initialize()
            Try
                ' Overwrites the "SingleUnit" name that the base constructor set before this
                ' constructor body ran.
                Me.m_Name = "SingleToSingleUnit"

                Me.In_Single.SetValue(0.0F)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Overrides Sub Clear()
            Try
                MyBase.Clear()

                ' MyBase.Clear resets the name to "SingleUnit" and Invert to False. Calling
                ' Initialize afterwards restores this node's name and its zero input.
                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing Then
                    Me.In_Single.Dispose()
                End If
            End If

            ' The base dispose then releases Out_Single, so only the input is disposed here.
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Data Xml "
        Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim S As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleToSingleUnit", "Schemas/N3Dv1.N3DNode.SingleToSingleUnit.v1.0.xsd")
            S.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd"))
            S.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.SingleUnit", "Schemas/N3Dv1.N3DNode.SingleUnit.v1.0.xsd"))
            Schemas.Add(S)
        End Sub

#End Region
#Region " Base Node Impl. "
        Protected Overrides Sub GetElaborationUnit()
            ' Example: an input of 1.5 lands in Out_Single here unchanged, and the base
            ' GetElaboration then clamps it to 1.0.
            Dim f As Single = Me.In_Single.GetValue
            Me.Out_Single.SetValue(f)
        End Sub

#End Region ' BaseNode Impl.

    End Class

#End Region
End Namespace
