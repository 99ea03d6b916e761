Option Explicit On

Imports N3DXML
Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.N3DColor

Namespace N3DNode

    ' /// <summary>Mulitply two color</summary>
    Public NotInheritable Class MulTwoColors
        Inherits BaseNode

        ' /// <summary>Out Color</summary>
        Public ReadOnly Out_Color As N3DConnection.Color
        ' /// <summary>In Color1</summary>
        Public ReadOnly In_Color1 As N3DConnection.Color
        ' /// <summary>In Color2</summary>
        Public ReadOnly In_Color2 As N3DConnection.Color

        '/// <summary>
        '/// Sub New
        '/// </summary>
        Public Sub New()
            ' Both connection collections are filled before Initialize runs, because Initialize
            ' writes default values into these connections.
            MyBase.New()

            '/// Add Out connection
            Out_Color = New N3DConnection.Color(Me)
            ' "Color" is the key this output is stored under in the out collection.
            m_colOutConnection.Add(Out_Color, "Color")


            '/// Add In connection
            In_Color1 = New N3DConnection.Color(Me)
            In_Color2 = New N3DConnection.Color(Me)
            m_colInConnection.Add(In_Color1, "Color1")
            m_colInConnection.Add(In_Color2, "Color2")

            '/// init node
            modNow3D.Initialize()
            Initialize()
        End Sub

        '/// <summary>
        '/// Initialize node
        '/// </summary>
        Private Sub Initialize()
            Try

                m_Name = "MulTwoColors"

                ' Both inputs start at ColorF.Zero, so the node has a defined result before
                ' anything is wired to it.
                In_Color1.SetValue(ColorF.Zero)
                In_Color2.SetValue(ColorF.Zero)

            Catch ex As Exception
                ' A failure while setting defaults is rethrown as an N3DException.Exception built
                ' from the original exception.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        '/// <summary>
        '/// Clear node
        '/// </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                ' Defaults are written after the base clear, so they are what the node holds once
                ' Clear returns.
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        '/// <summary>
        '/// Dispose
        '/// </summary>
        '/// <param name="disposing"></param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The flag makes a repeated call skip disposing the connections, but MyBase.Dispose is
            ' still reached on every call.
            If Not (Me.m_Disposed) Then
                If (disposing) Then
                    Out_Color.Dispose()

                    In_Color1.Dispose()
                    In_Color2.Dispose()
                End If
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        '/// <summary>
        '/// Get node elaboration
        '/// </summary>
        Public Overrides Sub GetElaboration()
            '/// In values
            Dim lColor1 As ColorF = In_Color1.GetValue
            ' The result is recomputed from the current input values on every call. Nothing is
            ' cached between calls.
            Dim lColor2 As ColorF = In_Color2.GetValue

            '/// mulitply
            Dim lfResult As ColorF = lColor1 * lColor2

            '/// Set Out value
            Out_Color.SetValue(lfResult)
        End Sub

#Region "Load & Save Schemas"


        '/// <summary>
        '/// Define Schema to read a class's XML
        '/// </summary>
        '/// <param name="Schemas">list of current schemas */</param>
        '/// <remarks>if a new version of the class is defined, then a class need to redefine only serialized informations and override LoadFromXML and SaveToXML as much as possible recall the function of base class that imlements similar features</remarks>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' The node is registered at schema version 1.0. The inner schemas list the element,
            ' base node and connection schemas that go with it.
            Dim lSchema As New N3DSchemaType("N3Dv1.N3DNode.MulTwoColors", "Schemas/N3Dv1.N3DNode.MulTwoColors.v1.0.xsd", Nothing, 1.0F, "")

            lSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(lSchema)
        End Sub

#End Region

    End Class

End Namespace
