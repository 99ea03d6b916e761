' Base class for scene objects that describes the XML schemas used to save and load them.
' SetFileTypeSchema returns the file-type description built on m_s_Basic, and SetSchemas appends
' two versions of the instance schema, each with the inner schemas it depends on.
Option Explicit On 

Imports N3Dv1.N3DXML
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DFlag
Imports N3Dv1.N3DException
Imports N3Dv1.N3DUndo

Namespace N3DInstance

    ''' <summary>
    ''' The attribute names the same string that m_s_Basic holds.
    ''' </summary>
    <FileSchema("N3Dv1.N3DXML.Object")> _
    Public Class [Object]
        Inherits BaseInstance

#Region "Custom Schemas"

        Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
            ' The file-type schema uses m_s_Basic as its name and nests the general N3Dv1.N3DXML
            ' schema.
            Dim objSchema As New N3DSchemaType(m_s_Basic, "Schemas/N3Dv1.N3DXML.Object.xsd", Nothing, 1.0, "")
            objSchema.InnerSchemas = New List(Of N3DSchemaType)
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0, ""))
            Return New N3DFileType(objSchema, "N3Dv1.N3DInstance.Object")
        End Function

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            ' Version 2.0 is appended before version 1.0; it also pulls in the node base and the
            ' instance, shape and material connection schemas.
            Dim objSchema As New N3DSchemaType("N3Dv1.N3DInstance.Object", "Schemas/N3Dv1.N3DInstance.Object.v2.0.xsd", Nothing, 2.0, "")
            objSchema.InnerSchemas = New List(Of N3DSchemaType)
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            ' BaseInstance is the only inner schema given the "ins" prefix, in both versions.
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2.0, "ins"))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0, ""))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0, ""))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(objSchema)

            ' Version 1.0 depends only on the element and BaseInstance v1.0 schemas.
            objSchema = New N3DSchemaType("N3Dv1.N3DInstance.Object", "Schemas/N3Dv1.N3DInstance.Object.v1.0.xsd", Nothing, 1.0, "")
            objSchema.InnerSchemas = New List(Of N3DSchemaType)
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
            objSchema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1.0, "ins"))
            Schemas.Add(objSchema)
        End Sub

        ''' <summary>
        ''' Shared by the file-type schema name and the FileSchema attribute.
        ''' </summary>
        Private Const m_s_Basic As String = "N3Dv1.N3DXML.Object"

#End Region

    End Class

End Namespace
