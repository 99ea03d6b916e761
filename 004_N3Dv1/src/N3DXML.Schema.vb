Imports System.Xml
Imports System.Xml.Schema
Imports System.IO

Partial Public MustInherit Class N3DXML

    Partial Public Structure N3DSchemaType

        ''' <summary>
        ''' Reads the XSD file at FilePath. Nothing is returned when there is no file, and a schema
        ''' that does not compile throws N3DSchemaException.
        ''' </summary>
        Public Function GetXmlSchema() As XmlSchema
            If FilePath = "" OrElse Not File.Exists(FilePath) Then Return Nothing
            Using v_Reader As XmlReader = XmlReader.Create(FilePath)
                Return XmlSchema.Read(v_Reader, AddressOf ValidationEventHandler)
            End Using
        End Function

    End Structure

    Private Shared Sub CloseReader(ByVal v_Reader As XmlReader)
        If v_Reader IsNot Nothing Then v_Reader.Close()
    End Sub

End Class
