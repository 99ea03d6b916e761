' Holds a keyed collection of maps and three map kinds that each turn a stored connection value
' and an intensity into a result. Maps.Add sets a map's parent links and stores it under a key.
' StandardWriterXML and GetClasses pass each call on to every stored map. StandardReadXML looks up
' each child element's local name among the maps already stored and hands that element to the
' matching map, so maps must be added before reading. Each map kind sets its name and key in a
' private Initialize, which runs from both its constructor and its Clear.
Option Strict On
Option Explicit On 


Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms
Imports System.Drawing
Imports TypeConverterAttribute = System.ComponentModel.TypeConverterAttribute
Imports System.Collections.ObjectModel
Imports System.Xml
Imports N3DXML
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DNode.N3DConnection


Namespace N3DMap
    Public NotInheritable Class Maps
        Inherits BaseElements

        Public Function Add(ByRef objMap As BaseMap, ByVal ParentNameSpace As N3DNameSpace, Optional ByRef sKey As String = "") As BaseMap
            Try
                ' An empty key falls back to "Map"; because sKey is ByRef, the caller's variable
                ' also receives this default.
                If sKey = "" Then sKey = "Map"
                ' Both parent links are set before the base Add stores the map.
                objMap.ParentMaps = Me
                objMap.ParentNameSpace = ParentNameSpace
                MyBase.Add(CType(objMap, BaseElement), sKey)
                Return objMap
            Catch ex As Exception
                ' Any failure, including one from the base Add, is wrapped in
                ' N3DException.Exception.
                Throw New N3DException.Exception(ex)
            End Try
        End Function

        Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)
            ' Each map writes its own XML in collection order; no wrapping element is written
            ' here.
            For Each objMap As BaseMap In m_colElement
                objMap.WriteXml(writer)
            Next
        End Sub


        ''' <summary>
        ''' Each map adds its own entries to the caller's collection.
        ''' </summary>
        Public Overrides Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)
            For Each objMap As BaseMap In m_colElement
                objMap.GetClasses(v_colClass)
            Next
        End Sub

        Public Overrides Sub StandardReadXML(ByVal reader As System.Xml.XmlReader)
            Try
                ' The first Read moves past the Maps start tag so that the loop begins at its
                ' children.
                reader.Read() ' Skip the Maps start tag
                While (reader.Read())
                    If reader.NodeType = XmlNodeType.Element Then
                        ' The element's local name is the lookup key: an element named "Single" is
                        ' read into the map stored under the key "Single". Reading never creates
                        ' maps, so an unknown name fails.
                        Dim strKey As String = reader.LocalName
                        Dim Map As BaseMap
                        Try
                            Map = CType(m_colElement.Item(strKey), BaseMap)
                        Catch ex As Exception
                            ' A failed lookup is reported as "Key map wrong!", and the original
                            ' exception is dropped.
                            Throw New Exception("Key map wrong!")
                        End Try
                        ' ReadSubtree gives the map a reader limited to this element and its
                        ' descendants.
                        Map.ReadXml(reader.ReadSubtree)
                    End If
                End While
                ' The reader passed in is closed once the loop ends, so the caller cannot go on
                ' reading from it.
                reader.Close()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

    End Class

    Public Class Opacity
        Inherits Color

        Public Sub New()
            ' Module-level setup runs before the name and key are set.
            modNow3D.Initialize()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Name = "Opacity"
                ' The key is kept equal to the name.
                m_strKey = m_Name
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear()
                ' Initialize runs after the base Clear, so the cleared map gets its name and key
                ' again.
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Public Overrides Function ApplyMapAttributes(ByVal v_Intensity As Single) As N3Dv1.N3DColor.ColorF
            ' The result is One minus the last value scaled by (1 - intensity). For example, a
            ' last value of 0.4 at intensity 0.5 gives l_Color = 0.2 and a result of One - 0.2.
            ' Intensity 1 gives One, and intensity 0 gives One minus the full last value.
            Dim l_Color As N3DColor.ColorF = Me.m_LastConnectionValue * (1 - v_Intensity)
            Return N3DColor.ColorF.One - l_Color
        End Function
    End Class

    Public Class Point3D
        Inherits BaseMap(Of N3Dv1.Point3D)

        Public Sub New()
            ' The base receives a new Point3D connection created with Nothing, and Initialize then
            ' gives it a starting value.
            MyBase.New(New N3Dv1.N3DNode.N3DConnection.Point3D(Nothing))
            modNow3D.Initialize()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Name = "Point3D"
                m_strKey = m_Name
                ' The in-connection starts at the origin (0, 0, 0).
                Me.InConnection.SetValue(New N3Dv1.Point3D(0, 0, 0))
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub


        Public Overridable Overloads Sub Clear()
            Try
                ' Clear hands a fresh connection to the base Clear. Initialize then sets the name,
                ' the key and the origin value again.
                MyBase.Clear(New N3Dv1.N3DNode.N3DConnection.Point3D(Nothing))
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Public Overrides Function ApplyMapAttributes(ByVal v_Intensity As Single) As N3Dv1.Point3D
            ' Intensity is ignored, and the last connection value is returned unchanged.
            Return MyBase.m_LastConnectionValue
        End Function

        Public Overrides Sub SetSchemas(ByVal Schemas As Global.System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType))
            ' Two schemas are registered. The first is this map type at version 2, with Maps v2.0,
            ' BaseNode and Connections inside it. The second is Maps at version 1, with BaseNode
            ' and Connections inside it.
            Dim Schema As New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, "")
            Schema.InnerSchemas = New System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
            ' The same variable is reused for the second, separate schema entry.
            Schema = New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1, "")
            Schema.InnerSchemas = New System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
        End Sub
        Public Overrides Function GetXsiTypeAttribute() As String
            ' This string identifies the map kind as its xsi type in XML.
            Return "map:point3d"
        End Function


    End Class

    Public Class [Single]
        Inherits BaseMap(Of Single)

        Public Sub New()
            MyBase.New(New N3Dv1.N3DNode.N3DConnection.Single(Nothing))
            modNow3D.Initialize()
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Name = "Single"
                m_strKey = m_Name
                ' The in-connection starts at 1.
                Me.InConnection.SetValue(1)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overridable Overloads Sub Clear()
            Try
                ' As in Point3D, a fresh connection is handed to the base Clear before Initialize
                ' sets the default of 1 again.
                MyBase.Clear(New N3Dv1.N3DNode.N3DConnection.Single(Nothing))
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
        Public Overrides Function ApplyMapAttributes(ByVal v_Intensity As Single) As Single
            ' The last value is scaled by intensity. For example, a last value of 2 at intensity
            ' 0.25 gives 0.5, and intensity 0 always gives 0.
            Return MyBase.m_LastConnectionValue * v_Intensity
        End Function

        Public Overrides Sub SetSchemas(ByVal Schemas As Global.System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType))
            ' This follows the same two-schema layout as Point3D, with the Single v2.0 schema as
            ' the first entry.
            Dim Schema As New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, "")
            Schema.InnerSchemas = New System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
            Schema = New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1, "")
            Schema.InnerSchemas = New System.Collections.Generic.List(Of Global.N3Dv1.N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New Global.N3Dv1.N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)
        End Sub
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:single"
        End Function
    End Class


End Namespace
