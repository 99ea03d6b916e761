' Defines the abstract base for BRDF nodes in the node graph. It also defines the type converter
' used for BRDF properties and the sample-and-PDF pair that sampling returns. Both construction
' and Clear go through a private Initialize, which names the node, registers an outgoing "BRDF"
' connection pointing at the node itself, and creates or empties the map collection. That map
' collection is the shared state here: XML writing and reading, class gathering and node gathering
' all walk it after the base node has done its own part. SetSchemas publishes three schema
' versions of the class, newest first.
Imports System.ComponentModel

Namespace N3DBRDF
<N3DXML.FileSchema("N3Dv1.N3DXML.BRDF"), _
TypeConverter(GetType(BRDFConverter))> _
Public MustInherit Class BaseBRDF
    Inherits N3DNode.BaseNode

    ''' <summary>
    ''' Maps owned by this BRDF. Initialize creates the collection once and afterwards only clears
    ''' it, so a reference taken from the Maps property stays the same object across Clear.
    ''' </summary>
    Protected m_colMap As N3DMap.Maps
    Protected m_ParentNameSpace As N3DXML.N3DNameSpace
    ''' <summary>
    ''' Implementations return the BRDF value for the current render session; BaseBRDFD and
    ''' BaseBRDFS forward this call, and BRDFSample, to their own abstract methods.
    ''' </summary>
    Public MustOverride Function BRDF(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
    ''' <summary>
    ''' Returns a sample point together with its PDF value for the given UV pair, packed as
    ''' SampleType.
    ''' </summary>
    Public MustOverride Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

    Public Sub New()
        ' Subclass constructors run this constructor implicitly first, so modNow3D.Initialize and
        ' this class's Initialize both run before a subclass's own Initialize.
        modNow3D.Initialize()
        Initialize()
    End Sub

    Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
        ' Stored before Initialize runs; the parameterless constructor leaves it Nothing until the
        ' ParentNameSpace property is set.
        m_ParentNameSpace = v_ParentNameSpace
        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' Runs from both constructors and again from every Clear, so each step has to cope with a node
    ''' that is already populated.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "Brdf"

            ' The existing "BRDF" connection is removed before a fresh one is added under the same
            ' key, so a rerun from Clear replaces the entry rather than adding it again.
            m_colOutConnection.Remove("BRDF")
            Dim conParentBrdf As New N3DNode.N3DConnection.BaseBRDF(Me)
            conParentBrdf.SetValue(Me)
            m_colOutConnection.Add(conParentBrdf, "BRDF")

            ' The first run creates the collection; later runs only empty it, so the same Maps
            ' object is kept.
            If m_colMap Is Nothing Then m_colMap = New N3DMap.Maps Else m_colMap.Clear()

        Catch ex As Exception
            ' Any failure is rethrown wrapped in the library's own exception type; Clear and the
            ' subclasses use the same pattern.
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            ' Base node state is reset first, then this class's connection and map collection are
            ' rebuilt; subclass Clear methods call this before their own Initialize.
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Maps are released only on an explicit dispose and only once. m_Disposed is set after the
        ' base call, so each level of a subclass chain still sees it as False when its own check
        ' runs.
        If m_Disposed = False Then
            If disposing Then
                If m_colMap IsNot Nothing Then
                    m_colMap.Dispose()
                    m_colMap = Nothing
                End If
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    <Browsable(False)> _
    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Maps() As N3DMap.Maps
        Get
            Return m_colMap
        End Get
    End Property

    <Browsable(False)> _
    Public Property ParentNameSpace() As N3DXML.N3DNameSpace
        Get
            Return m_ParentNameSpace
        End Get
        Set(ByVal value As N3DXML.N3DNameSpace)
            m_ParentNameSpace = value
        End Set
    End Property


    ''' <summary>
    ''' Builds the file type for stand-alone BRDF files: root schema "N3Dv1.N3DXML.BRDF" at version
    ''' 1, with the general N3DXML schema nested, tied to this class name. This matches the
    ''' FileSchema attribute on the class.
    ''' </summary>
    Public Overloads Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
        Dim InputINode As New N3DXML.N3DSchemaType("N3Dv1.N3DXML.BRDF", "Schemas/N3Dv1.N3DXML.BRDF.xsd", Nothing, 1, "")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1, ""))
        Dim FileType As New N3DXML.N3DFileType(InputINode, "N3Dv1.N3DBRDF.BaseBRDF")
        Return FileType
    End Function

    ''' <summary>
    ''' Adds three versions of this class's schema, newest first. Version 2.0 lists the maps,
    ''' element, BRDF connection and base-node schemas; 1.1 drops the connection schema; 1.0 has
    ''' neither the maps nor the connection schema.
    ''' </summary>
    Public Overloads Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim InputINode As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2, "")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1, "")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        Schemas.Add(InputINode)
    End Sub

    Public Overloads Overrides Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)
        ' Returns early when the collection already holds an entry keyed by this object's hash
        ' code. Otherwise the result of GetClass is added, and then each map adds its own classes.
        If v_colClass.Contains(CStr(Me.GetHashCode)) Then
            Exit Sub
        End If

        v_colClass.Add(GetClass)
        m_colMap.GetClasses(v_colClass)
    End Sub

    Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
        MyBase.WriteXml_NextSibling(writer)
        ' Written after the base node's content. The element name "maps" must match the case in
        ' ReadXml_NextSibling, or maps saved here are skipped on load.
        writer.WriteStartElement("maps", "N3Dv1.N3DBRDF.BaseBRDF")
        writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:maps")
        m_colMap.WriteXml(writer)
        writer.WriteEndElement()
    End Sub

    Friend Overrides Sub GetNodes(ByVal NodeList As Microsoft.VisualBasic.Collection, Optional ByVal bJumpItSelf As Boolean = False)
        If NodeList.Contains(CStr(Me.GetHashCode)) Then
            Exit Sub
        End If
        ' The bJumpItSelf argument is not used here: the base is always called with False and each
        ' map with True.
        MyBase.GetNodes(NodeList, False)
        For Each Map As N3DMap.BaseMap In m_colMap
            Map.GetNodes(NodeList, True)
        Next
    End Sub

    Public Overloads Sub Load(ByVal v_FileName As String)
        ' Passes False as the second argument of the base Load.
        MyBase.Load(v_FileName, False)
    End Sub

    Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
        ' The base node handles its own elements first. Only "maps" is read here, through a
        ' subtree reader, so the map collection cannot read past its element.
        MyBase.ReadXml_NextSibling(LocalName, reader)
        Select Case LocalName
            Case "maps"
                Me.m_colMap.ReadXml(reader.ReadSubtree)
        End Select
    End Sub
End Class

''' <summary>
''' Lets property grids expand a BRDF's properties. It reports String as a convertible source type
''' but leaves every actual conversion to ExpandableObjectConverter.
''' </summary>
Friend Class BRDFConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(System.String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class

''' <summary>
''' Result of a sampling call: the sampled point and the PDF value that goes with it.
''' </summary>
Public Structure SampleType
    Public Sample As Point3D
    Public PDF As Single

    Public Sub New(ByVal v_Sample As Point3D, ByVal v_PDF As Single)
        Sample = v_Sample
        PDF = v_PDF
    End Sub
End Structure
End Namespace
