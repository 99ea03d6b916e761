' Color map node. Its input is a Color connection carrying N3DColor.ColorF with ColorF.One as the
' default value, and its output is the last input value multiplied by the intensity. Construction
' runs the base defaults, installs the connection, then sets the name, key and default; Clear
' repeats that sequence with a fresh connection. The class registers its own schema entries and
' writes itself with xsi type "map:color".
Namespace N3DMap
    Public Class Color

        Inherits BaseMap(Of N3DColor.ColorF)

        ''' <summary>
        ''' The input is a Color connection with no filter node, as Clear installs.
        ''' </summary>
        Public Sub New()
            MyBase.New(New N3DNode.N3DConnection.Color(Nothing))
            modNow3D.Initialize()
            ' Runs after both base constructors, so the name "Color" and the default value
            ' override what BaseMap.Initialize derived from the earlier name.
            Initialize()
        End Sub

#Region " Private "
        Private Sub Initialize()
            Try
                m_Name = "Color"
                m_strKey = m_Name
                ' InConnection here is the typed property from BaseMap(Of ColorF); this runs on
                ' every construction and every Clear, so the input starts from ColorF.One each
                ' time.
                InConnection.SetValue(N3DColor.ColorF.One)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region " Public "
        ''' <summary>
        ''' Pulisce la mappa
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                ' The old input is replaced with a fresh Color connection before the name and
                ' default are restored.
                MyBase.Clear(New N3DNode.N3DConnection.Color(Nothing))
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' With intensity 0.5 and an input of ColorF.One, this returns ColorF.One * 0.5.
        ''' </summary>
        Public Overrides Function ApplyMapAttributes(ByVal v_Intensity As Single) As N3DColor.ColorF
            Return m_LastConnectionValue * v_Intensity
        End Function

        ''' <summary>
        ''' The base SetSchemas is not called, so Maps 2.0 appears here only as an inner schema of
        ''' the Color 2.0 entry, while Maps 1.0 is still added on its own; the entries are added in
        ''' the order Color 2.0, then Maps 1.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            Dim v_NewSchema As N3DXML.N3DSchemaType
            Dim v_NewInnerSchema As N3DXML.N3DSchemaType

            v_NewSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", _
                                                   "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", _
                                                   Nothing, _
                                                   2.0)
            v_NewSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                                        "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                                        Nothing, 2.0)
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                                        Nothing, 1.0, "bn")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                                        Nothing, 1.0)
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)
            Schemas.Add(v_NewSchema)


            v_NewSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                                "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", _
                                                Nothing, 1.0)
            v_NewSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                                         Nothing, 1.0, "bn")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                                        Nothing, 1.0)
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)
            Schemas.Add(v_NewSchema)

        End Sub

        ''' <summary>
        ''' The "map" prefix matches the xsi prefix passed by BaseMap.SetWriterMainTag and the
        ''' namespace prefix given to the input connection.
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:color"
        End Function

#End Region

    End Class

End Namespace
