' Builds a node graph: each node owns a collection of input and output connections, computes its
' outputs from its inputs in GetElaboration, and passes link notices from its inputs on to its
' outputs. BaseNode holds the shared machinery, and Bitmap and BlendTwoColors are concrete nodes
' that create and register their own connections in their constructors. Because BaseNode's
' constructor runs first, the connection collections already exist when a derived constructor adds
' to them. Serialization walks the graph upstream through linked input connections to gather
' classes and nodes. Writing emits a connections element and, while saving, the upstream nodes;
' reading dispatches on child element names and rebuilds nodes by reflection.
Option Explicit On
Option Strict On
Option Compare Binary

Imports System.Xml
Imports System.Reflection

Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.N3DElement

Namespace N3DNode
    <N3DXML.FileSchema("N3Dv1.N3DXML.Shader")> _
    Partial Public Class BaseNode
        Inherits BaseElement

        ''' <summary>
        ''' Schema version written by SetSchemas for the BaseNode schema entry.
        ''' </summary>
        Private Const _Version As Single = 1.0!

        Public Delegate Sub onLinkedEventHandler(ByVal Source As BaseConnection)
        ''' <summary>
        ''' Raised after a link notice from an input connection has been forwarded to every output
        ''' connection.
        ''' </summary>
        Public Event onLinked As onLinkedEventHandler

        ''' <summary>
        ''' Prefix and namespace used for the in and out elements inside the connections element
        ''' when writing XML.
        ''' </summary>
        Public Structure ConnectionsTagType
            Dim Prefix As String
            Dim SchemaName As String
            Public Sub New(ByVal v_Prefix As String, ByVal v_SchemaName As String)
                Prefix = v_Prefix
                SchemaName = v_SchemaName
            End Sub
        End Structure
        Protected m_colOutConnection As BaseConnections
        ''' <summary>
        ''' Declared WithEvents so that m_colInConnection_onLinked receives the collection's
        ''' onLinked event.
        ''' </summary>
        Protected WithEvents m_colInConnection As BaseConnections

        ''' <summary>
        ''' Elements registered through AddClient and RemoveClient; only their count is exposed.
        ''' </summary>
        Private m_Clients As BaseCollection
        Protected m_ConnectionsTag As ConnectionsTagType


        ''' <summary>
        ''' modNow3D.Initialize runs before the node's own defaults are set.
        ''' </summary>
        Public Sub New()
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Private, so each class level has its own Initialize and a derived node's version never
        ''' replaces this one. The connection collections are created only when missing, so a Clear
        ''' keeps the same collection objects while the client list is replaced.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_Name = "Node"
                Me.m_OldKey = Me.m_Name
                Me.m_strKey = Me.m_Name
                ' The old client list is emptied before a new one takes its place.
                If (Me.m_Clients IsNot Nothing) Then
                    Me.m_Clients.Clear()
                End If
                Me.m_Clients = New BaseCollection
                If (Me.m_colOutConnection Is Nothing) Then Me.m_colOutConnection = New BaseConnections(Me)
                If (Me.m_colInConnection Is Nothing) Then Me.m_colInConnection = New BaseConnections(Me)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Base state is reset first, then this level's defaults; derived Clear overrides follow
        ''' the same order, so defaults are restored from BaseNode upward.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                Call MyBase.Clear()
                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Connection collections are disposed only on an explicit dispose, but the fields are
        ''' released in both paths. The base Dispose is always called, even on a repeated call.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If (Not Me.m_Disposed) Then
                If disposing Then
                    ' Dispose here all Managed object.
                    If (Me.m_colOutConnection IsNot Nothing) Then Call Me.m_colOutConnection.Dispose()
                    If (Me.m_colInConnection IsNot Nothing) Then Call Me.m_colInConnection.Dispose()
                End If

                ' Set large fields to null.
                Me.m_colOutConnection = Nothing
                Me.m_colInConnection = Nothing
            End If
            ' Call Base class Dispose().
            Call MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property InConnections() As BaseConnections
            Get
                Return Me.m_colInConnection
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property OutConnections() As BaseConnections
            Get
                Return Me.m_colOutConnection
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property ConnectionsTag() As ConnectionsTagType
            Get
                Return Me.m_ConnectionsTag
            End Get
        End Property

        <ComponentModel.Browsable(True)> _
        Public ReadOnly Property ClientCount() As Integer
            Get
                Return Me.m_Clients.Count
            End Get
        End Property

        Friend Sub AddClient(ByVal objElement As BaseElement)
            If (objElement IsNot Nothing) Then Call Me.m_Clients.Add(objElement)
        End Sub

        Friend Sub RemoveClient(ByVal objElement As BaseElement)
            If (objElement IsNot Nothing) Then Call Me.m_Clients.Remove(objElement)
        End Sub

        ''' <summary>
        ''' Overridden only to carry the Browsable(True) attribute; get and set forward to the base
        ''' property.
        ''' </summary>
        <ComponentModel.Browsable(True)> _
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(value As String)
                MyBase.Name = value
            End Set
        End Property

        ''' <summary>
        ''' Empty in BaseNode; concrete nodes override it to read their input connections and set
        ''' their outputs.
        ''' </summary>
        Public Overridable Sub GetElaboration()

        End Sub

        ''' <summary>
        ''' When an input reports a link that can flow, the notice is passed to every output
        ''' connection and then raised as this node's own onLinked. A source whose CanFlow is False
        ''' stops here, and no event is raised.
        ''' </summary>
        Private Sub m_colInConnection_onLinked(ByVal Source As BaseConnection) Handles m_colInConnection.onLinked
            Dim O As BaseConnection
            If (Not Source.CanFlow) Then Exit Sub
            For Each O In Me.m_colOutConnection
                Call O.Fire_onLinked(Source)
            Next
            RaiseEvent onLinked(Source)
        End Sub

#Region "Read Write Xml"

        ''' <summary>
        ''' File-level schema is the Shader schema with N3DXML as inner schema, tied to the BaseNode
        ''' class name.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
            Dim Schem As New N3DXML.N3DSchemaType("N3Dv1.N3DXML.Shader", "Schemas/N3Dv1.N3DXML.Shader.xsd", Nothing, 1.0!, "")
            Schem.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0!, ""))
            Return New N3DXML.N3DFileType(Schem, "N3Dv1.N3DNode.BaseNode")
        End Function

        ''' <summary>
        ''' Appends BaseNode's schema entry, with N3DElement as its inner schema, to the caller's
        ''' list.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim Schem As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, BaseNode._Version, "")
            Schem.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Schemas.Add(Schem)
        End Sub

        ''' <summary>
        ''' Recurses upstream through linked input connections. It returns at once when a key equal
        ''' to this node's hash code is already in the collection or when m_CanSave is False. While
        ''' Saving, only connections with CanFlow are followed. Otherwise every linked connection is
        ''' followed; for example Saving=True with CanFlow=False skips the link, and Saving=False
        ''' follows it.
        ''' </summary>
        Public Overrides Sub GetClasses(v_colClass As Collection)
            Dim C As BaseConnection
            If (v_colClass.Contains(CStr(Me.GetHashCode))) Then Return
            If (Me.m_CanSave = False) Then Return
            MyBase.GetClasses(v_colClass)
            For Each C In Me.m_colInConnection
                If (C.CanFlow Or Not Me.Saving) AndAlso _
                            (C.LinkedConnection IsNot Nothing) AndAlso (C.LinkedConnection.Node IsNot Nothing) Then
                    Call C.LinkedConnection.Node.GetClasses(v_colClass)
                End If
                ' Each input connection's own Node is visited too, whether or not it is linked.
                If (C.Node IsNot Nothing) Then Call C.Node.GetClasses(v_colClass)
            Next
        End Sub

        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, _
                                                 ByVal v_MainElementPrefix As String, _
                                                 ByVal v_MainElementNS As String, _
                                                 ByVal v_XSITypeValue As String, _
                                                 ByVal v_XSITypePrefix As String, _
                                                 ByVal v_MainElementWriteClass As Boolean)
            ' An empty tag selects BaseNode's defaults: element n3dnode, prefix bn, BaseNode
            ' namespace and xsi type nt:n3dnode.
            If (v_MainElementTag <> "") Then
                Call MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
            Else
                Call MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dnode", "nt", True)
            End If
        End Sub

        ''' <summary>
        ''' Base attributes are written first, then the node name.
        ''' </summary>
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New N3DXML.N3DXMLAttribute("name", CStr(Me.m_Name)))
        End Sub

        ''' <summary>
        ''' After the base siblings, a connections element is written in the BaseNode namespace. Its
        ''' in and out children appear only when their collection is non-empty. While Saving, a
        ''' nodes element follows, holding every node that GetNodes gathers upstream of this one.
        ''' </summary>
        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            Dim NodeList As Collection
            Dim C As BaseNode
            MyBase.WriteXml_NextSibling(writer)
            'Connections Tag Nexts
            Me.SetWriterConnectionsTag(New BaseNode.ConnectionsTagType("", ""))
            writer.WriteStartElement("connections", "N3Dv1.N3DNode.BaseNode")
            ' The xsi:type value is the chosen prefix plus ":connections", for example
            ' bn:connections.
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", Me.m_ConnectionsTag.Prefix & ":connections")
            If (Me.m_colInConnection.Count > 0) Then
                writer.WriteStartElement("in", Me.m_ConnectionsTag.SchemaName)
                Call Me.m_colInConnection.WriteXml(writer)
                writer.WriteEndElement()
            End If
            If (Me.m_colOutConnection.Count > 0) Then
                writer.WriteStartElement("out", Me.m_ConnectionsTag.SchemaName)
                Call Me.m_colOutConnection.WriteXml(writer)
                writer.WriteEndElement()
            End If
            writer.WriteEndElement()
            'Nodes Tag Nexts
            If (Me.Saving = True) Then
                writer.WriteStartElement("nodes", "N3Dv1.N3DNode.BaseNode")
                NodeList = New Collection
                Call Me.GetNodes(NodeList, False)
                For Each C In NodeList
                    Call C.WriteXml(writer)
                Next
                writer.WriteEndElement()
            End If
        End Sub

        ''' <summary>
        ''' A tag with a prefix is stored as given. An empty one selects the BaseNode tag, "bn" in
        ''' the BaseNode namespace, as SetWriterMainTag does for the main element.
        ''' </summary>
        Protected Overridable Sub SetWriterConnectionsTag(ByVal v_ConnectionsTag As ConnectionsTagType)
            ' A tag with an empty prefix but a schema name still gets the BaseNode default; the
            ' schema name alone is discarded.
            If (v_ConnectionsTag.Prefix <> "") Then
                Me.m_ConnectionsTag = v_ConnectionsTag
            Else
                Me.m_ConnectionsTag = New ConnectionsTagType("bn", "N3Dv1.N3DNode.BaseNode")
            End If
        End Sub

        ''' <summary>
        ''' Collects nodes keyed by hash code, skipping any key already present. A node adds itself
        ''' only when it can save, isn't Saving and bJumpItSelf is False, and it adds itself before
        ''' recursing, so the list runs downstream to upstream. Each node checks its own Saving flag
        ''' for the CanFlow filter. Recursive calls use the default bJumpItSelf, so only the first
        ''' node can be skipped.
        ''' </summary>
        Friend Overridable Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
            Dim C As BaseConnection
            If (NodeList.Contains(CStr(Me.GetHashCode))) Then Return
            If (Me.CanSave = True) Then
                If (Not Me.Saving) AndAlso (Not bJumpItSelf) Then
                    Call NodeList.Add(Me, CStr(Me.GetHashCode))
                End If
                For Each C In Me.InConnections
                    If (C.CanFlow Or Not Me.Saving) AndAlso _
                            (C.LinkedConnection IsNot Nothing) AndAlso (C.LinkedConnection.Node IsNot Nothing) Then
                        Call C.LinkedConnection.Node.GetNodes(NodeList)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' The cast throws if the loaded element is not a BaseNode.
        ''' </summary>
        Public Overloads Function Load(ByVal v_FileName As String) As BaseNode
            Return CType(MyBase.Load(v_FileName, True), BaseNode)
        End Function

        ''' <summary>
        ''' An empty tag falls back to n3dnode, matching the writer's default.
        ''' </summary>
        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            If (v_MainElementTag <> "") Then
                Call MyBase.SetReaderMainTag(v_MainElementTag)
            Else
                Call MyBase.SetReaderMainTag("n3dnode")
            End If
        End Sub

        ''' <summary>
        ''' Each child is read through ReadSubtree, so a connection collection sees only its own
        ''' element. Names other than in, out and nodes are ignored here.
        ''' </summary>
        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
            Select Case LocalName
                Case "in"
                    Call Me.m_colInConnection.ReadXml(reader.ReadSubtree)
                Case "out"
                    Call Me.m_colOutConnection.ReadXml(reader.ReadSubtree)
                Case "nodes"
                    Call Me.ReadNodes(reader.ReadSubtree)
            End Select
        End Sub

        ''' <summary>
        ''' A missing name keeps the current one; the name is taken before the base attributes are
        ''' read.
        ''' </summary>
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            Dim Name As String = Attributes.Read("name", True)
            If (Name IsNot Nothing) Then Me.m_Name = Name
            Call MyBase.ReadAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' Each n3dnode element's class attribute is a full type name that is created from this
        ''' assembly by reflection and then reads its own subtree. CreateInstance returns Nothing
        ''' for an unknown type, which raises the exception below. A type that is not a BaseNode
        ''' fails the CType cast instead.
        ''' </summary>
        Private Sub ReadNodes(ByVal reader As System.Xml.XmlReader)
            Dim AssemblyExecuting As Assembly
            Dim C As BaseNode
            Dim NodeClass As String
            Try
                While (reader.Read)
                    Select Case reader.NodeType
                        Case Xml.XmlNodeType.Element
                            Select Case reader.LocalName
                                Case "n3dnode"
                                    NodeClass = reader.GetAttribute("class")
                                    AssemblyExecuting = System.Reflection.Assembly.GetExecutingAssembly
                                    C = CType(AssemblyExecuting.CreateInstance(NodeClass), BaseNode)
                                    If (C Is Nothing) Then
                                        Throw New Exception("Node type attribute is not a valid namespace.")
                                    Else
                                        Call C.ReadXml(reader.ReadSubtree)
                                    End If
                            End Select
                    End Select
                End While
                ' Closing the subtree reader leaves the parent reader on the end of the nodes
                ' element.
                Call reader.Close()
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Node that samples an image at the input point and sends the pixel color to its output; the
    ''' image type follows the file extension.
    ''' </summary>
    Public NotInheritable Class Bitmap
        Inherits BaseNode

        ''' <summary>
        ''' Version of the current Bitmap schema; SetSchemas also lists the 1.0 schema.
        ''' </summary>
        Private Const _Version As Single = 1.1!
        Public ReadOnly Out_Color As N3DConnection.Color
        Public ReadOnly In_Point As N3DConnection.PointF2D

        ''' <summary>
        ''' Image settings are kept here even with no image, so the FileName setter can apply them
        ''' to an image it creates later.
        ''' </summary>
        Protected m_bBifilter As Boolean
        Protected m_Exposure As Single
        Protected m_Gamma As Single

        ''' <summary>
        ''' Holds either an N3DDrawing.HDR or an N3DDrawing.Bitmap, chosen by the FileName setter.
        ''' </summary>
        Private m_Image As N3DDrawing.ImageBase

        ''' <summary>
        ''' BaseNode's constructor has already run, so the connection collections exist. The
        ''' connections must be created before Initialize, which sets In_Point's value.
        ''' </summary>
        Public Sub New()
            'class Node implementation----------------------------------------
            Out_Color = New N3DConnection.Color(Me)
            Me.m_colOutConnection.Add(CType(Me.Out_Color, BaseConnection), "Color", False)

            In_Point = New N3DConnection.PointF2D(Me)
            Me.m_colInConnection.Add(CType(Me.In_Point, BaseConnection), "Point", False)
            '-----------------------------------------------------------------

            'class implementation---------------------------------------------
            Call modNow3D.Initialize()
            '-----------------------------------------------------------------
            Call Me.Initialize()
        End Sub

        ''' <summary>
        ''' Restores default settings and the input point (0,0). m_Image is left alone, so Clear
        ''' keeps the loaded image.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_Name = "Bitmap"
                Me.In_Point.SetValue(New PointF2D(0.0!, 0.0!))
                Me.m_bBifilter = True
                Me.m_Exposure = 0.0!
                Me.m_Gamma = 1.0!
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                Call MyBase.Clear()
                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Connections and the image are disposed only on an explicit dispose; the base Dispose
        ''' then disposes the connection collections.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If (Not Me.m_Disposed) Then
                If disposing Then
                    ' Dispose here all Managed object.
                    Me.Out_Color.Dispose()
                    Me.In_Point.Dispose()
                    If (Me.m_Image IsNot Nothing) Then Call Me.m_Image.Dispose()
                End If

                ' Set large fields to null.
                Me.m_Image = Nothing
            End If
            ' Call Base class Dispose().
            Call MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

        ''' <summary>
        ''' Each setter stores the value and pushes it to the current image if one exists.
        ''' </summary>
        Public Property Bifilter() As Boolean
            Get
                Bifilter = Me.m_bBifilter
            End Get
            Set(ByVal value As Boolean)
                Me.m_bBifilter = value
                If (Me.m_Image IsNot Nothing) Then Me.m_Image.Bifilter = value
            End Set
        End Property

        Public Property Exposure() As Single
            Get
                Exposure = Me.m_Exposure
            End Get
            Set(ByVal value As Single)
                Me.m_Exposure = value
                If (Me.m_Image IsNot Nothing) Then Me.m_Image.Exposure = value
            End Set
        End Property

        Public Property Gamma() As Single
            Get
                Gamma = Me.m_Gamma
            End Get
            Set(ByVal value As Single)
                Me.m_Gamma = value
                If (Me.m_Image IsNot Nothing) Then Me.m_Image.Gamma = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns an empty string when no image exists.
        ''' </summary>
        <ComponentModel.Editor(GetType(N3Dv1.AttributeEditors.FileNameEditorBMP), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property FileName() As String
            Get
                If (Me.m_Image Is Nothing) Then Return ""
                Return Me.m_Image.FileName
            End Get
            Set(ByVal value As String)
                ' The extension is compared in upper case, so .hdr and .HDR both pick HDR, and any
                ' other extension picks Bitmap. The image is replaced, with the old one disposed,
                ' only when its type differs; for example, switching from a.png to b.hdr disposes
                ' the Bitmap and creates an HDR.
                If (System.IO.Path.GetExtension(value).ToUpper = ".HDR") Then
                    If (Not TypeOf Me.m_Image Is N3DDrawing.HDR) Then
                        If (Me.m_Image IsNot Nothing) Then Me.m_Image.Dispose()
                        Me.m_Image = New N3DDrawing.HDR
                    End If
                Else
                    If (Not TypeOf Me.m_Image Is N3DDrawing.Bitmap) Then
                        If (Me.m_Image IsNot Nothing) Then Me.m_Image.Dispose()
                        Me.m_Image = New N3DDrawing.Bitmap
                    End If
                End If
                ' The stored settings are applied before the file name is assigned.
                Me.m_Image.Bifilter = Me.m_bBifilter
                Me.m_Image.Exposure = Me.m_Exposure
                Me.m_Image.Gamma = Me.m_Gamma
                Me.m_Image.FileName = value
            End Set
        End Property

        ''' <summary>
        ''' Size.Empty when no image is loaded.
        ''' </summary>
        Public ReadOnly Property Size() As System.Drawing.Size
            Get
                If (Me.m_Image IsNot Nothing) Then Return Me.m_Image.Size
                Return System.Drawing.Size.Empty
            End Get
        End Property

        ''' <summary>
        ''' No image or an empty file name yields ColorF.Zero; otherwise the pixel at the input
        ''' point becomes the output color.
        ''' </summary>
        Public Overrides Sub GetElaboration()
            Dim v_File As String
            Dim v_Point As PointF2D = CType(Me.In_Point.GetValue, PointF2D)
            If (Me.m_Image Is Nothing) Then
                Me.Out_Color.SetValue(N3DColor.ColorF.Zero)
                Exit Sub
            End If
            v_File = ""
            v_File = Me.m_Image.FileName
            If (v_File = "") Then
                Me.Out_Color.SetValue(N3DColor.ColorF.Zero)
                Exit Sub
            End If
            Dim v_Color = Me.m_Image.GetPixel(v_Point)
            Me.Out_Color.SetValue(v_Color)
        End Sub

#Region "Read Write Xml"

        ''' <summary>
        ''' Two entries share the Bitmap name: version 1.1 first, then 1.0, each with the same inner
        ''' schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim Schem As N3DXML.N3DSchemaType
            Schem = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Bitmap", "Schemas/N3Dv1.N3DNode.Bitmap.v1.1.xsd", Nothing, Bitmap._Version, "")
            Schem.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(Schem)

            Schem = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Bitmap", "Schemas/N3Dv1.N3DNode.Bitmap.v1.0.xsd", Nothing, 1.0!, "")
            Schem.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(Schem)
        End Sub

        ''' <summary>
        ''' Bifilter is written in lower case, for example True becomes "true". The file name is
        ''' made relative to the directory of N3DXML.FilePath, and numbers use g_EngCultureInfo.
        ''' </summary>
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New N3DXML.N3DXMLAttribute("bifilter", Me.Bifilter.ToString(g_EngCultureInfo).ToLower))
            Attributes.Add(New N3DXML.N3DXMLAttribute("filename", Get_RelativePath(Me.FileName, System.IO.Path.GetDirectoryName(N3DXML.FilePath))))
            Attributes.Add(New N3DXML.N3DXMLAttribute("exposure", (Me.Exposure.ToString(g_EngCultureInfo))))
            Attributes.Add(New N3DXML.N3DXMLAttribute("gamma", (Me.Gamma.ToString(g_EngCultureInfo))))
        End Sub

        ''' <summary>
        ''' Bifilter is set before FileName, so the image created by the setter gets it. Exposure
        ''' and gamma are read afterwards and reach the image through their setters. A missing
        ''' exposure or gamma keeps the current value.
        ''' </summary>
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            Dim value As String
            Me.Bifilter = Boolean.Parse(Attributes.Read("bifilter", True))
            Me.FileName = Get_AbsolutePath(Attributes.Read("filename", True), System.IO.Path.GetDirectoryName(N3DXML.FilePath))
            value = Attributes.Read("exposure", False)
            If value IsNot Nothing Then
                Me.Exposure = Single.Parse(value, g_EngCultureInfo)
            End If
            value = Attributes.Read("gamma", False)
            If value IsNot Nothing Then
                Me.Gamma = Single.Parse(value, g_EngCultureInfo)
            End If
            Call MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Node that blends two input colors by a weight taken from its Blender input.
    ''' </summary>
    Public NotInheritable Class BlendTwoColors
        Inherits BaseNode

        Public ReadOnly Out_Color As N3DConnection.Color
        Public ReadOnly In_Blender As N3DConnection.Single
        Public ReadOnly In_Color1 As N3DConnection.Color
        Public ReadOnly In_Color2 As N3DConnection.Color

        ''' <summary>
        ''' Out_Color is registered under key Color, and the inputs under Blender, Color1 and
        ''' Color2.
        ''' </summary>
        Public Sub New()
            Out_Color = New N3DConnection.Color(Me)
            Me.m_colOutConnection.Add(CType(Me.Out_Color, BaseConnection), "Color", False)

            In_Blender = New N3DConnection.Single(Me)
            In_Color1 = New N3DConnection.Color(Me)
            In_Color2 = New N3DConnection.Color(Me)
            Me.m_colInConnection.Add(CType(Me.In_Blender, BaseConnection), "Blender", False)
            Me.m_colInConnection.Add(CType(Me.In_Color1, BaseConnection), "Color1", False)
            Me.m_colInConnection.Add(CType(Me.In_Color2, BaseConnection), "Color2", False)
            '-----------------------------------------------------------------

            'class implementation---------------------------------------------
            Call modNow3D.Initialize()
            '-----------------------------------------------------------------
            Call Me.Initialize()
        End Sub

        ''' <summary>
        ''' The default weight is 0.5 and both colors start at ColorF.Zero.
        ''' </summary>
        Private Sub Initialize()
            Try
                Me.m_Name = "BlendTwoColors"
                Me.In_Blender.SetValue(0.5!)
                Me.In_Color1.SetValue(N3DColor.ColorF.Zero)
                Me.In_Color2.SetValue(N3DColor.ColorF.Zero)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                Call MyBase.Clear()
                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only the four connections are disposed here; the base Dispose handles the collections.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If (Not Me.m_Disposed) Then
                If disposing Then
                    ' Dispose here all Managed object.
                    Me.Out_Color.Dispose()
                    Me.In_Blender.Dispose()
                    Me.In_Color1.Dispose()
                    Me.In_Color2.Dispose()
                End If
            End If
            ' Call Base class Dispose().
            Call MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

        Public Overrides Sub GetElaboration()
            Dim v_Blender As Single = Me.In_Blender.GetValue
            Dim v_Color1 As N3DColor.ColorF = Me.In_Color1.GetValue
            Dim v_Color2 As N3DColor.ColorF = Me.In_Color2.GetValue

            ' The weight is held to [0,1]; for example 1.7 becomes 1.0 and -0.2 becomes 0.0.
            v_Blender = Clamp(v_Blender, 0.0!, 1.0!)

            ' The clamped weight is wrapped in a ColorF because ColorF.Blend takes its weight as a
            ' color.
            Dim v_Blend As New N3DColor.ColorF(v_Blender)
            Dim v_Out As N3DColor.ColorF = N3DColor.ColorF.Blend(v_Color1, v_Color2, v_Blend)
            Me.Out_Color.SetValue(v_Out)
        End Sub

#Region "Read Write Xml"

        ''' <summary>
        ''' Registers one 1.0 schema entry with the N3DElement, BaseNode and Connections schemas as
        ''' inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim Schem As N3DXML.N3DSchemaType
            Schem = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BlendTwoColors", "Schemas/N3Dv1.N3DNode.BlendTwoColors.v1.0.xsd", Nothing, 1.0!, "")
            Schem.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, ""))
            Schem.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0!, ""))

            Schemas.Add(Schem)
        End Sub

#End Region

    End Class

End Namespace
