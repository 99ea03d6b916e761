Option Explicit On

Imports N3DXML
Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.N3DColor

Namespace N3DNode

    ' /// <summary>
    ' /// Convert ColorF to Single as color average
    ' /// </summary>
    Public NotInheritable Class ColorToSingle
        Inherits BaseNode

        ' /// <summary>Out Single</summary>
        Public ReadOnly Out_Single As N3DConnection.Single
        ' /// <summary>In Color</summary>
        Public ReadOnly In_Color As N3DConnection.Color

        '/// <summary>
        '/// Sub New
        '/// </summary>
        Public Sub New()
            ' The connections are created and keyed before Initialize, which writes the input
            ' default into them.
            MyBase.New()

            '/// Add Out connection
            Out_Single = New N3DConnection.Single(Me)
            m_colOutConnection.Add(Out_Single, "Single")


            '/// Add In connection
            In_Color = New N3DConnection.Color(Me)
            ' "Color" is the key this input is stored under in the in collection.
            m_colInConnection.Add(In_Color, "Color")

            '/// init node
            modNow3D.Initialize()
            Initialize()
        End Sub

        '/// <summary>
        '/// Initialize node
        '/// </summary>
        Private Sub Initialize()
            Try

                m_Name = "ColorToSingle"

                ' The input starts at ColorF.Zero, so the output is defined before a colour is
                ' connected.
                In_Color.SetValue(ColorF.Zero)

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
            ' still called every time.
            If Not (Me.m_Disposed) Then
                If (disposing) Then
                    Out_Single.Dispose()

                    In_Color.Dispose()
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
            Dim lColor As ColorF = In_Color.GetValue
            ' get average value
            Dim lResult As Single = lColor.Average()

            '/// Set Out value
            Out_Single.SetValue(lResult)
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
            Dim lSchema As New N3DSchemaType("N3Dv1.N3DNode.ColorToSingle", "Schemas/N3Dv1.N3DNode.ColorToSingle.v1.0.xsd", Nothing, 1.0F, "")

            lSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            lSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(lSchema)
        End Sub

#End Region

    End Class

End Namespace
