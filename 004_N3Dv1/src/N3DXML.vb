' Reads and writes a custom XML file format and checks it against XML schemas registered by
' derived classes. Save writes an n3dxml root with an xsi:type naming the file-type schema, then a
' classes list of class name and version pairs, then an element wrapper around the object's own
' XML. Load reverses this in two passes over one seekable stream. The first pass checks the root
' and collects the class list. The second pass validates against the schemas of those classes and
' hands the first inner element to a new instance or to this object. Derived classes plug in
' through overridable hooks for schemas, main tag, attributes and child elements, and the shared
' class list passes each class's stored version to GetVersion while reading.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Resources
Imports System.Xml.Schema
Imports System.Reflection
Imports System.IO
Imports System.Windows.Forms
Imports System.ComponentModel
Partial Public MustInherit Class N3DXML
    Inherits N3DUndo.Undo
    Implements IXmlSerializable
    ''' <summary>
    ''' Set once in Initialize from SetFileTypeSchema. It holds the namespace that the root xsi:type
    ''' must resolve to, the base namespace the main element's schema type must derive from, and the
    ''' main element's tag settings.
    ''' </summary>
    Protected m_FileTypeSchema As N3DFileType
    ''' <summary>
    ''' Filled by the SetSchemas override during construction; every version lookup, schema-set
    ''' build and writer prefix comes from this list.
    ''' </summary>
    Private m_Schemas As List(Of N3DSchemaType)
    ''' <summary>
    ''' Holds the last validation message with its line number, reset to empty each time a stream is
    ''' opened for reading.
    ''' </summary>
    Private m_ValidateErrorMessage As String
    ''' <summary>
    ''' Shared by all instances: the path of the file last opened or saved, or the executable path
    ''' when the stream was not a FileStream.
    ''' </summary>
    Public Shared FilePath As String

    ''' <summary>
    ''' Pairs a prefix with a namespace URI.
    ''' </summary>
    Public Structure N3DNameSpace
        Public Prefix As String
        Public [NameSpace] As String

        Public Sub New(ByVal v_Prefix As String, ByVal v_NameSpace As String)
            Prefix = v_Prefix
            [NameSpace] = v_NameSpace
        End Sub

    End Structure


    ''' <summary>
    ''' Describes one file type: the schema its root xsi:type must name, the namespace
    ''' (TagSchemaBase) the main element's schema type must derive from, and how the main element is
    ''' tagged when written.
    ''' </summary>
    Public Structure N3DFileType
        Public SchemaType As N3DSchemaType
        ''' <summary>
        ''' Namespace searched up the main element's schema type chain by SearchSchemaNameSpace;
        ''' when empty, Save refuses to write.
        ''' </summary>
        Public TagSchemaBase As String

        ''Default Main Element Values
        Public m_MainElementTag As String
        Public m_MainElementPrefix As String
        Public m_MainElementNS As String
        Public m_XSITypeValue As String
        Public m_XSITypePrefix As String
        Public m_MainElementWriteClass As Boolean

        Public Property MainElementTag() As String
            Get
                Return m_MainElementTag
            End Get
            Set(ByVal value As String)
                m_MainElementTag = value
            End Set
        End Property
        Public Property MainElementPrefix() As String
            Get
                Return m_MainElementPrefix
            End Get
            Set(ByVal value As String)
                m_MainElementPrefix = value
            End Set
        End Property

        Public Property MainElementNS() As String
            Get
                Return m_MainElementNS
            End Get
            Set(ByVal value As String)
                m_MainElementNS = value
            End Set
        End Property


        Public Property XSITypeValue() As String
            Get
                Return m_XSITypeValue
            End Get
            Set(ByVal value As String)
                m_XSITypeValue = value
            End Set
        End Property

        Public Property XSITypePrefix() As String
            Get
                Return m_XSITypePrefix
            End Get
            Set(ByVal value As String)
                m_XSITypePrefix = value
            End Set
        End Property

        Public Property MainElementWriteClass() As Boolean
            Get
                Return m_MainElementWriteClass
            End Get
            Set(ByVal value As Boolean)
                m_MainElementWriteClass = value
            End Set
        End Property


        ''' <summary>
        ''' Starts every main-element setting at the built-in defaults: tag n3delement with prefix
        ''' ele, and xsi:type et:n3delement, whose prefix matches XSITypePrefix et. The class
        ''' attribute is not written.
        ''' </summary>
        Public Sub New(ByVal v_SchemaType As N3DSchemaType, ByVal v_TagSchemaBase As String)
            SchemaType = v_SchemaType
            TagSchemaBase = v_TagSchemaBase
            m_MainElementTag = "n3delement"
            m_MainElementPrefix = "ele"
            m_MainElementNS = "N3Dv1.N3DElement"
            m_XSITypeValue = "et:n3delement"
            m_XSITypePrefix = "et"
            m_MainElementWriteClass = False
        End Sub

        ''' <summary>
        ''' Changes only the tag name and keeps the prefix, namespace and xsi:type values that were
        ''' there before.
        ''' </summary>
        Public Sub setMainElement(ByVal v_MainElementTag As String)
            m_MainElementTag = v_MainElementTag
        End Sub

        ''' <summary>
        ''' Replaces all six main-element settings at once; StandardWriterXML relies on this
        ''' overload through SetWriterMainTag.
        ''' </summary>
        Public Sub setMainElement(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, _
                                    ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, _
                                    ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            m_MainElementTag = v_MainElementTag
            m_MainElementPrefix = v_MainElementPrefix
            m_MainElementNS = v_MainElementNS
            m_XSITypeValue = v_XSITypeValue
            m_XSITypePrefix = v_XSITypePrefix
            m_MainElementWriteClass = v_MainElementWriteClass

        End Sub
    End Structure

    ''' <summary>
    ''' A single name and value pair, collected when reading and emitted as an XML attribute when
    ''' writing.
    ''' </summary>
    Public Structure N3DXMLAttribute
        Public Name As String
        Public Value As String
        Public Sub New(ByVal v_Name As String, ByVal v_Value As String)
            Name = v_Name
            Value = v_Value
        End Sub
    End Structure

    ''' <summary>
    ''' Keyed set of attributes used in two directions: when writing, overrides of WriteAttributes
    ''' fill it; when reading, ReadAttributes pulls values from the wrapped reader through Read.
    ''' </summary>
    Public Class N3DXMLAttributes
        Inherits N3DDispose
        Implements System.Collections.IEnumerable

#Region "Members"
        ''' <summary>
        ''' VB Collection keyed by attribute name, so lookups and replacements go by name, and
        ''' enumeration follows insertion order.
        ''' </summary>
        Private m_colElement As New Collection
        ''' <summary>
        ''' Only set by the reader constructor; Read needs it, while the writing path uses the
        ''' parameterless constructor and never calls Read.
        ''' </summary>
        Private m_Reader As XmlReader
#End Region

        Public Sub New()
        End Sub
        ''' <summary>
        ''' The reader must be positioned on the element whose attributes will be read.
        ''' </summary>
        Public Sub New(ByVal v_Reader As XmlReader)
            m_Reader = v_Reader
        End Sub

        ''' <summary>
        ''' Empties the collection only on explicit disposal, then drops both references and marks
        ''' the inherited m_Disposed flag after the base class has run.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If m_colElement IsNot Nothing Then m_colElement.Clear()
                End If
                'Release unmanaged resources here
                m_colElement = Nothing
                m_Reader = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Replaces any earlier value with the same name; because the old entry is removed and the
        ''' new one appended, a replaced attribute moves to the end of the write order. Example: add
        ''' a, b, then a again, and the order is b, a.
        ''' </summary>
        Public Sub Add(ByRef Attribute As N3DXMLAttribute)
            If m_colElement.Contains(Attribute.Name) Then
                m_colElement.Remove(Attribute.Name)
            End If
            m_colElement.Add(Attribute, Attribute.Name)
        End Sub
        ''' <summary>
        ''' Behaves exactly like Add: it removes any entry with the same name and appends the new
        ''' one.
        ''' </summary>
        Public Sub ReadeAttribute(ByRef Attribute As N3DXMLAttribute)
            If m_colElement.Contains(Attribute.Name) Then
                m_colElement.Remove(Attribute.Name)
            End If
            m_colElement.Add(Attribute, Attribute.Name)
        End Sub
        ''' <summary>
        ''' Yields the stored N3DXMLAttribute values themselves, which is why StandardWriterXML can
        ''' cast each item straight back.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Dim v_colReturn As System.Collections.IEnumerator
            v_colReturn = m_colElement.GetEnumerator
            Return v_colReturn
        End Function

        Public Function Contains(ByVal v_Name As String) As Boolean
            Return m_colElement.Contains(v_Name)
        End Function
        ''' <summary>
        ''' An optional attribute that is absent returns Nothing and is not recorded. A required one
        ''' is always recorded, even when its value is Nothing. A name already recorded keeps its
        ''' first value, while the current reader value is still returned.
        ''' </summary>
        Public Function Read(ByVal v_Name As String, ByVal v_Required As Boolean) As String
            ' The optional case is handled first so that a missing optional attribute leaves no
            ' entry that a later Contains check would see.
            If Not v_Required AndAlso m_Reader.GetAttribute(v_Name) Is Nothing Then Return Nothing
            Dim v_Value As String = m_Reader.GetAttribute(v_Name)
            ' Unlike Add, this never overwrites, so repeated reads of one name keep the first
            ' recorded entry.
            If Not m_colElement.Contains(v_Name) Then _
                m_colElement.Add(New N3DXMLAttribute(v_Name, v_Value), v_Name)
            Return v_Value

        End Function

    End Class

    Partial Public Structure N3DSchemaType


        ''' <summary>
        ''' Compared with XmlSchema.TargetNamespace when a schema set is built, and written as the
        ''' namespace URI in xmlns declarations, so it acts as the schema's namespace.
        ''' </summary>
        Public SchemaName As String
        ''' <summary>
        ''' Made absolute in the constructor when it is not empty.
        ''' </summary>
        Public FilePath As String
        ''' <summary>
        ''' Groups schemas into versions; GetSchemaSet picks every registered schema whose version
        ''' equals the requested one.
        ''' </summary>
        Public Version As Single
        ''' <summary>
        ''' When not empty, StandardWriterXML declares this prefix for SchemaName on the main
        ''' element.
        ''' </summary>
        Public PrefixForWriter As String
        Public ResourceManager As ResourceManager

        ''' <summary>
        ''' Dependent schemas that are added to the same schema set and get their own writer
        ''' prefixes. The list is Nothing until the first AddInnerSchemas call.
        ''' </summary>
        Public InnerSchemas As List(Of N3DSchemaType)


        ''' <summary>
        ''' Version defaults to 1.0 and the prefix to empty; the base SetFileTypeSchema passes empty
        ''' strings and 0 to get a placeholder schema.
        ''' </summary>
        Public Sub New(ByVal v_SchemaName As String, ByVal v_FilePath As String, Optional ByVal v_ResourceManager As ResourceManager = Nothing, Optional ByVal v_Version As Single = 1.0F, Optional ByVal v_PrefixForWriter As String = "")
            SchemaName = v_SchemaName
            FilePath = v_FilePath
            ResourceManager = v_ResourceManager
            Version = v_Version
            PrefixForWriter = v_PrefixForWriter

            ' Relative paths are resolved against the application's startup folder through
            ' Get_AbsolutePath, so results do not depend on the current directory.
            If FilePath <> "" Then FilePath = Get_AbsolutePath(FilePath, Application.StartupPath)

        End Sub

        ''' <summary>
        ''' Because this is a structure, the list is created on the copy the call is made on; a copy
        ''' taken earlier keeps Nothing, while copies taken later share the same list.
        ''' </summary>
        Public Sub AddInnerSchemas(ByVal v_Schema As N3DSchemaType)

            ' The list is created lazily, so schemas with no inner schemas keep Nothing, and every
            ' reader of this field checks for it.
            If InnerSchemas Is Nothing Then InnerSchemas = New List(Of N3DSchemaType)

            InnerSchemas.Add(v_Schema)

        End Sub

        ''' <summary>
        ''' Turns any schema validation event, including warnings, into an N3DSchemaException that
        ''' carries the original exception.
        ''' </summary>
        Private Sub ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)

            Throw New N3DSchemaException(e.Message, e.Exception)

        End Sub

    End Structure

    ''' <summary>
    ''' One entry of the file's classes list: a type's full name and the schema version it was
    ''' written with.
    ''' </summary>
    Public Structure N3DClass

        Public Name As String
        Public Version As Single

        Public Sub New(ByVal v_Name As String, ByVal v_Version As Single)
            Name = v_Name
            Version = v_Version
        End Sub

    End Structure

    ''' <summary>
    ''' The shared module is initialised before the schemas are set up.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        Initialize()

    End Sub
    ''' <summary>
    ''' SetSchemas and SetFileTypeSchema are overridable and are called from the base constructor,
    ''' so derived overrides run before the derived constructor body and cannot rely on fields it
    ''' sets.
    ''' </summary>
    Private Sub Initialize()

        Try
            m_Saving = False
            m_CanSave = True
            ' The list must exist before SetSchemas, which fills this instance rather than
            ' returning a new list.
            m_Schemas = New List(Of N3DSchemaType)

            SetSchemas(m_Schemas)
            ' The file type is read after the schemas are registered, so the override may refer to
            ' them.
            m_FileTypeSchema = SetFileTypeSchema()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Clears the schema list only on explicit disposal, then releases it and lets the base class
    ''' dispose.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If Not m_Schemas Is Nothing Then m_Schemas.Clear()
            End If
            'Release unmanaged resources here
            m_Schemas = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Raised for schema validation problems reported through N3DSchemaType.
    ''' </summary>
    Public Class N3DSchemaException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal innerException As Exception)
            MyBase.New(Message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Attribute that carries a type's full name as text.
    ''' </summary>
    Public Class FileSchema
        Inherits System.Attribute
        Public TypeFullName As String
        Public Sub New(ByVal v_TypeFullName As String)
            TypeFullName = v_TypeFullName
        End Sub
    End Class

    ''' <summary>
    ''' Filled from GetVersion at the start of StandardReadXML; it is 0 when this type is not in the
    ''' loaded class list.
    ''' </summary>
    Protected m_FileVersion As Single
    Private m_Saving As Boolean

#Region "N3DFile Methods"

    ''' <summary>
    ''' True only while Save is running; it is reset in Save's Finally block even when writing
    ''' fails.
    ''' </summary>
    Protected ReadOnly Property Saving() As Boolean
        Get
            Return m_Saving
        End Get
    End Property
    Protected m_CanSave As Boolean

    <Browsable(False)> _
    Public Property CanSave() As Boolean
        Get
            Return m_CanSave
        End Get
        Set(value As Boolean)
            m_CanSave = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ValidateErrorMessage() As String
        Get
            Return m_ValidateErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Hook for derived classes to register their N3DSchemaType entries. The base version registers
    ''' none, which leaves GetMaxVersion at -1 and makes GetSchemaSet throw.
    ''' </summary>
    Public Overridable Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))

    End Sub
    ''' <summary>
    ''' The base placeholder has an empty schema name and an empty TagSchemaBase, so Save throws
    ''' until a derived class returns a real file type.
    ''' </summary>
    Public Overridable Function SetFileTypeSchema() As N3DFileType

        Dim v_N3DSchemaType As New N3DSchemaType("", "", Nothing, 0.0F, "")
        Dim v_FileType As New N3DFileType(v_N3DSchemaType, "")
        Return v_FileType

    End Function

    ''' <summary>
    ''' Returns the XmlSchema of the highest registered version.
    ''' </summary>
    Public Overridable Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema

        Return GetN3DSchemaByVersion(GetMaxVersion).GetXmlSchema

    End Function

    ''' <summary>
    ''' Defaults to the newest registered version.
    ''' </summary>
    Public Function GetSchemaSet() As XmlSchemaSet

        Return GetSchemaSet(GetMaxVersion)

    End Function
    Public Function GetSchemaSet(ByVal Version As Single) As XmlSchemaSet

        Return GetSchemaSet(Version, Nothing)

    End Function

    ''' <summary>
    ''' Merges the schemas for one version into the given set, or into a new one. Each schema is
    ''' added only when no schema in the set already has its SchemaName as target namespace, so
    ''' repeated calls with a shared set add each namespace once. The file-type schema and its inner
    ''' schemas are added after the version schemas.
    ''' </summary>
    Public Function GetSchemaSet(ByVal Version As Single, ByVal mySchemaSet As XmlSchemaSet) As XmlSchemaSet

        If mySchemaSet Is Nothing Then mySchemaSet = New XmlSchemaSet

        Dim v_Exist As Boolean = False
        Dim v_Found As Boolean = False
        Dim xschema As XmlSchema

        Try

            ' Every registered schema with the requested version counts, not just the first match.
            For Each m_schema As N3DSchemaType In m_Schemas
                If m_schema.Version = Version Then
                    v_Exist = False
                    ' A namespace already in the set is skipped together with its inner schemas,
                    ' yet the version still counts as found.
                    For Each s_Schema As XmlSchema In mySchemaSet.Schemas
                        If s_Schema.TargetNamespace = m_schema.SchemaName Then
                            v_Exist = True
                            Exit For
                        End If
                    Next
                    If Not v_Exist Then
                        xschema = m_schema.GetXmlSchema
                        If xschema IsNot Nothing Then
                            mySchemaSet.Add(xschema)
                            ' Inner schemas are only added when the outer schema produced an
                            ' XmlSchema, and each one is checked for duplicates on its own.
                            If m_schema.InnerSchemas IsNot Nothing Then
                                For Each m_InnerSchema As N3DSchemaType In m_schema.InnerSchemas
                                    v_Exist = False
                                    For Each s_Schema As XmlSchema In mySchemaSet.Schemas
                                        If s_Schema.TargetNamespace = m_InnerSchema.SchemaName Then
                                            v_Exist = True
                                            Exit For
                                        End If
                                    Next
                                    If Not v_Exist Then
                                        xschema = m_InnerSchema.GetXmlSchema
                                        If xschema IsNot Nothing Then mySchemaSet.Add(xschema)
                                    End If
                                Next
                            End If
                        End If
                    End If
                    v_Found = True
                End If
            Next
            ' The file-type schema is added only when at least one schema of the requested version
            ' exists; otherwise the method throws. Example: registered versions are 1.0 and 2.0,
            ' and asking for 1.5 fails with the version-not-found message.
            If v_Found Then
                v_Exist = False
                For Each s_Schema As XmlSchema In mySchemaSet.Schemas
                    If s_Schema.TargetNamespace = m_FileTypeSchema.SchemaType.SchemaName Then
                        v_Exist = True
                        Exit For
                    End If
                Next
                If Not v_Exist Then
                    xschema = m_FileTypeSchema.SchemaType.GetXmlSchema
                    If xschema IsNot Nothing Then
                        mySchemaSet.Add(xschema)
                        If m_FileTypeSchema.SchemaType.InnerSchemas IsNot Nothing Then
                            For Each m_InnerSchema As N3DSchemaType In m_FileTypeSchema.SchemaType.InnerSchemas
                                v_Exist = False
                                For Each s_Schema As XmlSchema In mySchemaSet.Schemas
                                    If s_Schema.TargetNamespace = m_InnerSchema.SchemaName Then
                                        v_Exist = True
                                        Exit For
                                    End If
                                Next
                                If Not v_Exist Then
                                    xschema = m_InnerSchema.GetXmlSchema
                                    If xschema IsNot Nothing Then mySchemaSet.Add(xschema)
                                End If
                            Next
                        End If
                    End If
                End If
                Return mySchemaSet
            Else
                Throw New Exception("The " & Version.ToString & " version of the " & Me.GetType.ToString & " schema not found")
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Builds one schema set covering every class listed in a file by creating an instance of each
    ''' class and passing the growing set through its GetSchemaSet at the listed version.
    ''' </summary>
    Public Function GetSchemaSetByClasses(ByRef arClasses As List(Of N3DClass)) As XmlSchemaSet

        Dim xml_Set As New XmlSchemaSet
        Try
            For Each m_class As N3DClass In arClasses
                Dim ele As N3DElement.BaseElement = CreateElement(m_class.Name)
                ' The same set is passed on and returned each time, so namespaces shared by
                ' several classes are added only once.
                xml_Set = ele.GetSchemaSet(m_class.Version, xml_Set)
            Next

            Return xml_Set

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Creates an element from a full type name. The type is looked up only in the executing
    ''' assembly, must be concrete and must derive from N3DElement.BaseElement. Otherwise, or when
    ''' the name is Nothing, the method throws the not-valid message.
    ''' </summary>
    Private Shared Function CreateElement(ByVal v_ClassName As String) As N3DElement.BaseElement

        Dim v_Type As Type = Nothing
        If v_ClassName IsNot Nothing Then v_Type = [Assembly].GetExecutingAssembly().GetType(v_ClassName)
        If v_Type Is Nothing OrElse v_Type.IsAbstract OrElse Not GetType(N3DElement.BaseElement).IsAssignableFrom(v_Type) Then
            Throw New Exception("Class " & v_ClassName & " not valid.")
        End If
        ' Activator.CreateInstance needs a public parameterless constructor on the resolved type.
        Return DirectCast(Activator.CreateInstance(v_Type), N3DElement.BaseElement)

    End Function

    ''' <summary>
    ''' Opens the file read-only and closes the stream in Finally whatever the outcome, after the
    ''' reader overload has looked at the header.
    ''' </summary>
    Public Function ValidateXml(ByVal v_FilePath As String, ByRef rootType As Type) As Boolean

        Dim v_Stream As IO.FileStream = Nothing
        Try
            v_Stream = New FileStream(v_FilePath, FileMode.Open, FileAccess.Read)
            Return ValidateXml(Load(v_Stream), rootType)
        Catch ex As Exception
            Throw ex
        Finally
            If v_Stream IsNot Nothing Then v_Stream.Close()
            v_Stream = Nothing
        End Try

    End Function

    Public Function ValidateXml(ByVal v_Stream As Stream, ByRef rootType As Type) As Boolean
        Return ValidateXml(Load(v_Stream), rootType)
    End Function

    ''' <summary>
    ''' Checks only the file header and does not run schema validation. It returns True and sets
    ''' rootType from the class attribute of the first element inside the element wrapper, provided
    ''' the root is n3dxml and its xsi:type resolves to this file type's schema name.
    ''' </summary>
    Public Function ValidateXml(ByVal reader As XmlReader, ByRef rootType As Type) As Boolean
        Try
            Do
            Loop While reader.Read And reader.NodeType <> XmlNodeType.Element
            ' The root must be n3dxml in the N3Dv1.N3DXML namespace, which is exactly what Save
            ' writes.
            If reader.LocalName = "n3dxml" And reader.NamespaceURI = "N3Dv1.N3DXML" Then
                'Read Type Attribute
                Dim v_MainElementType As String = reader.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                ' The xsi:type value is split at the colon, and the prefix is turned back into its
                ' namespace URI through the root's xmlns declaration. Example: Save writes
                ' tp:n3dxml with xmlns:tp set to the schema name, so the split gives tp, and the
                ' lookup returns the schema name for comparison.
                Dim v_Splited() As String = Split(v_MainElementType, ":")
                Dim v_Prefix As String
                If v_Splited.Length = 2 Then
                    v_Prefix = v_Splited(0)
                    v_MainElementType = reader.GetAttribute("xmlns:" & v_Prefix)
                End If

                If v_MainElementType = m_FileTypeSchema.SchemaType.SchemaName AndAlso _
                    reader.ReadToFollowing("element", "N3Dv1.N3DXML") Then
                    ' Skips forward from the element wrapper to its first child element, which is
                    ' the saved main element.
                    Do
                    Loop While reader.Read And reader.NodeType <> XmlNodeType.Element
                    ' rootType is resolved in the executing assembly; an unknown name still
                    ' returns True with rootType set to Nothing.
                    Dim v_ClassName As String = reader.GetAttribute("class")
                    If v_ClassName IsNot Nothing And v_ClassName <> "" Then
                        Dim v_Assembly As [Assembly] = [Assembly].GetExecutingAssembly()
                        rootType = v_Assembly.GetType(v_ClassName)
                        Return True
                    End If
                End If

            End If
            Return False

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Records the message with its line number and throws it, so the first validation error or
    ''' warning stops reading; Load reports it as a file type mismatch.
    ''' </summary>
    Private Sub XmlReaderSettings_ValidationEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
        m_ValidateErrorMessage = e.Message & " (line " & e.Exception.LineNumber & ")"
        Throw New Exception(m_ValidateErrorMessage)
    End Sub

    ''' <summary>
    ''' Wraps a reader in a validating reader that checks against the newest registered version's
    ''' schema set.
    ''' </summary>
    Public Function GetReaderWithValidation(ByVal reader As XmlReader) As XmlReader

        Dim v_SchemaSet As XmlSchemaSet = GetSchemaSet()
        Dim v_read_settings As XmlReaderSettings = New XmlReaderSettings()
        v_read_settings.Schemas = v_SchemaSet
        v_read_settings.ValidationType = ValidationType.Schema
        ' Warnings are reported as well as errors, and the handler throws on either.
        v_read_settings.ValidationFlags = XmlSchemaValidationFlags.ProcessInlineSchema Or XmlSchemaValidationFlags.ReportValidationWarnings
        AddHandler v_read_settings.ValidationEventHandler, AddressOf XmlReaderSettings_ValidationEventHandler
        Return XmlReader.Create(reader, v_read_settings)

    End Function
    ''' <summary>
    ''' Same as the overload above but uses the given schema set, which Load builds from the file's
    ''' own class list.
    ''' </summary>
    Public Function GetReaderWithValidation(ByVal reader As XmlReader, ByVal v_SchemaSet As XmlSchemaSet) As XmlReader

        Dim v_read_settings As XmlReaderSettings = New XmlReaderSettings()

        v_read_settings.Schemas = v_SchemaSet
        v_read_settings.ValidationType = ValidationType.Schema
        v_read_settings.ValidationFlags = XmlSchemaValidationFlags.ProcessInlineSchema Or XmlSchemaValidationFlags.ReportValidationWarnings
        AddHandler v_read_settings.ValidationEventHandler, AddressOf XmlReaderSettings_ValidationEventHandler
        Return XmlReader.Create(reader, v_read_settings)

    End Function
    ''' <summary>
    ''' Returns the highest Version among the registered schemas, or -1 when none are registered.
    ''' Example: versions 1.0 and 1.5 give 1.5.
    ''' </summary>
    Public Function GetMaxVersion() As Single

        Dim v_Return As Single = -1
        For Each m_schema As N3DSchemaType In m_Schemas
            If m_schema.Version > v_Return Then
                v_Return = m_schema.Version
            End If
        Next
        Return v_Return

    End Function


#End Region


#Region "Shared Functions"

    ''' <summary>
    ''' Returns the first registered schema with exactly this version. With no match the function
    ''' ends without a Return and yields a default N3DSchemaType whose fields are Nothing or zero.
    ''' </summary>
    Public Function GetN3DSchemaByVersion(ByVal v_Version As Single) As N3DSchemaType

        For Each m_schema As N3DSchemaType In m_Schemas
            If m_schema.Version = v_Version Then
                Return m_schema
            End If
        Next

    End Function

    ''' <summary>
    ''' Walks up the base type chain of a schema type and returns True as soon as one type's
    ''' qualified name is in the given namespace. Example: a main element typed in a derived
    ''' namespace whose base type lives in TagSchemaBase matches on the second step.
    ''' </summary>
    Public Shared Function SearchSchemaNameSpace(ByVal v_BaseXmlSchemaType As XmlSchemaType, ByVal v_SearchNameSpace As String) As Boolean

        If v_BaseXmlSchemaType Is Nothing Then Return False

        If v_BaseXmlSchemaType.QualifiedName.Namespace = v_SearchNameSpace Then Return True

        ' Recursion ends when BaseXmlSchemaType is Nothing at the top of the chain.
        Return SearchSchemaNameSpace(v_BaseXmlSchemaType.BaseXmlSchemaType, v_SearchNameSpace)

    End Function

    ''' <summary>
    ''' Returns the first registered schema whose name matches exactly; like the version lookup, it
    ''' yields a default structure when none match.
    ''' </summary>
    Public Function GetN3DSchemaByName(ByVal v_SchemaName As String) As N3DSchemaType

        For Each m_schema As N3DSchemaType In m_Schemas
            If v_SchemaName = m_schema.SchemaName Then
                Return m_schema
            End If
        Next

    End Function

#End Region

    ''' <summary>
    ''' Each read pass goes through here: it records the source path in the shared FilePath, clears
    ''' the last validation message and wraps the stream without validation.
    ''' </summary>
    Private Function Load(ByVal v_Stream As Stream) As XmlReader

        If TypeOf (v_Stream) Is FileStream Then
            FilePath = CType(v_Stream, FileStream).Name
        Else
            FilePath = Application.ExecutablePath
        End If
        m_ValidateErrorMessage = ""
        Return XmlReader.Create(v_Stream)

    End Function

    ''When inherits, this function must regenerated with correct namespaces.
    Public Overridable Function Load(ByVal v_FileName As String, ByVal v_CreateClass As Boolean) As Object

        ' Opens the file read-only and closes it in Finally. Any failure is rethrown with the file
        ' type mismatch prefix, so messages from the stream overload can carry that prefix twice.
        Dim v_Stream As IO.FileStream = Nothing

        Try
            v_Stream = New FileStream(v_FileName, FileMode.Open, FileAccess.Read)
            Return Load(v_Stream, v_CreateClass)

        Catch ex As Exception
            Throw New Exception("n3dxml file type mismatch!" & vbCrLf & ex.Message)
        Finally
            If v_Stream IsNot Nothing Then v_Stream.Close()
            v_Stream = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loads in two passes over one stream, so the stream must be seekable. The first pass checks
    ''' the root, reads the class list and builds a schema set from it. The second pass rereads from
    ''' the start with validation and reads the main element. With v_CreateClass the element is
    ''' built as a new instance of its class attribute and returned; otherwise this object reads it
    ''' and Nothing is returned.
    ''' </summary>
    Public Overridable Function Load(ByVal v_Stream As Stream, ByVal v_CreateClass As Boolean) As Object

        Dim v_ReaderValidate As XmlReader = Nothing
        Dim v_ReaderMain As XmlReader = Nothing

        Try
            ''Validate File
            v_ReaderValidate = Load(v_Stream)

            ' Moves to the first element, which is the document root.
            Do
            Loop While v_ReaderValidate.Read And v_ReaderValidate.NodeType <> XmlNodeType.Element
            If v_ReaderValidate.LocalName = "n3dxml" And v_ReaderValidate.NamespaceURI = "N3Dv1.N3DXML" Then
                'Read Type Attribute
                Dim v_MainElementType As String = v_ReaderValidate.GetAttribute("type", "http://www.w3.org/2001/XMLSchema-instance")
                Dim v_Splited() As String = Split(v_MainElementType, ":")
                Dim v_Prefix As String
                If v_Splited.Length = 2 Then
                    v_Prefix = v_Splited(0)
                    v_MainElementType = v_ReaderValidate.GetAttribute("xmlns:" & v_Prefix)
                End If

                ' The prefix from xsi:type has already been resolved to a namespace URI, which
                ' must equal this file type's schema name.
                If v_MainElementType = m_FileTypeSchema.SchemaType.SchemaName Then

                    Dim v_schemas As XmlSchemaSet
                    ' The classes list comes before the element wrapper in the file, so it can be
                    ' read before anything is validated.
                    If v_ReaderValidate.ReadToFollowing("classes", "N3Dv1.N3DXML") Then
                        m_Classes = ReadClassesTag(v_ReaderValidate)
                        ' m_Classes is shared, so this load replaces the class list that
                        ' GetVersion uses on every instance.
                        v_schemas = GetSchemaSetByClasses(m_Classes)
                    Else
                        Throw New System.Exception("File not valid.")
                    End If


                    ' The non-validating reader is closed and the stream rewound, so the
                    ' validating pass starts at the top.
                    v_ReaderValidate.Close()
                    v_Stream.Seek(0, SeekOrigin.Begin)

                    v_ReaderValidate = Load(v_Stream)
                    ''Read the file
                    v_ReaderMain = GetReaderWithValidation(v_ReaderValidate, v_schemas)
                    'Load - 7 - Read The Main Tag
                    If v_ReaderMain.ReadToFollowing("element", "N3Dv1.N3DXML") Then
                        ' From the element wrapper, moves to its first child element, which is the
                        ' saved main element; its schema type is then known from validation.
                        Do
                        Loop While v_ReaderMain.Read And v_ReaderMain.NodeType <> XmlNodeType.Element


                        ' The main element's schema type, or one of its base types, must lie in
                        ' TagSchemaBase; otherwise the file belongs to another file type.
                        If SearchSchemaNameSpace(v_ReaderMain.SchemaInfo.SchemaType, m_FileTypeSchema.TagSchemaBase) Then

                            If v_CreateClass Then
                                Dim v_ClassName As String = v_ReaderMain.GetAttribute("class")
                                If v_ClassName IsNot Nothing And v_ClassName <> "" Then

                                    ' A missing or empty class attribute skips creation, and
                                    ' Nothing is returned.
                                    Dim v_Return As N3DElement.BaseElement = CreateElement(v_ClassName)
                                    ' ReadSubtree confines the element to its own subtree, and
                                    ' StandardReadXML closes that subtree reader when it finishes.
                                    v_Return.ReadXml(v_ReaderMain.ReadSubtree)

                                    Return v_Return
                                End If
                            Else
                                ' Reads the main element into this instance.
                                ReadXml(v_ReaderMain.ReadSubtree)
                            End If

                        Else
                            Throw New System.Exception("File not valid.")
                        End If
                    Else
                        Throw New System.Exception("File not valid.")
                    End If
                Else
                    Throw New System.Exception("File not valid.")
                End If
            Else
                Throw New System.Exception("File not valid.")
            End If


            ' Reached when this instance read the element itself, or when the class attribute was
            ' empty.
            Return Nothing
        Catch ex As Exception
            ' Every failure, including validation exceptions, is reported with the file type
            ' mismatch prefix.
            Throw New Exception("n3dxml file type mismatch!" & vbCrLf & ex.Message)
        Finally
            ' Both readers are closed here whether loading succeeded or failed.
            CloseReader(v_ReaderMain)
            CloseReader(v_ReaderValidate)
        End Try

    End Function

    ''' <summary>
    ''' Set the Main Tag of this file for reading and writing the file
    ''' </summary>
    ''' <param name="v_MainElementTag">Tag Name of the main element.</param>
    Protected Overridable Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        ' Only the tag name changes; the other main-element settings stay as they are.
        m_FileTypeSchema.setMainElement(v_MainElementTag)
    End Sub
#Region "Read Functions"

    ''' <summary>
    ''' Reads the main element from a reader positioned on it. The class's version is fetched first
    ''' and SetReaderMainTag is called with an empty string. Each element with the main tag gets its
    ''' attributes read through ReadAttributes, and any other element goes to ReadXml_NextSibling.
    ''' The loop stops at the main tag's end element or at the end of the reader.
    ''' </summary>
    Public Overridable Sub StandardReadXML(ByVal reader As XmlReader)

        Try
            'Read - 1 - Version
            m_FileVersion = GetVersion()

            'Read - 2 - Set Main Element Tag Name If Custom
            SetReaderMainTag("")

            'Read - 7 - Read The Main Tag
            Do While reader.Read()
                ' Only start and end elements matter; text, whitespace and comments are skipped.
                If reader.NodeType = XmlNodeType.Element Then
                    Select Case reader.LocalName
                        ' The main element's own start tag is matched by its local name and turned
                        ' into an attribute collection for the ReadAttributes override.
                        Case m_FileTypeSchema.MainElementTag
                            Dim ele As New N3DXMLAttributes(reader)
                            ReadAttributes(ele)
                            ele.Dispose()
                        Case Else
                            ' The element's local name is passed on so an override can branch on
                            ' it while the reader still sits on that element.
                            ReadXml_NextSibling(reader.LocalName, reader)
                    End Select
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    ' Stopping at the main tag's end element keeps the reader from running into
                    ' content after it.
                    If reader.LocalName = m_FileTypeSchema.MainElementTag Then
                        Exit Do
                    End If
                End If
            Loop

            ' Closing the reader here ends the subtree reader created by Load.
            reader.Close()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' IXmlSerializable entry point; it delegates to StandardReadXML.
    ''' </summary>
    Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
        StandardReadXML(reader)
    End Sub

    ''' <summary>
    ''' Hook for derived classes to read child elements; the base version reads nothing.
    ''' </summary>
    Protected Overridable Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As XmlReader)

    End Sub

    ''' <summary>
    ''' Hook for derived classes to pull attributes through N3DXMLAttributes.Read; the base version
    ''' reads none.
    ''' </summary>
    Friend Overridable Sub ReadAttributes(ByRef Attributes As N3DXMLAttributes)

    End Sub

    ''' <summary>
    ''' Collects every class element until the end of the classes element. The version is parsed
    ''' with g_EngCultureInfo, the same culture WriteClasses uses, so a value such as 1.5 reads back
    ''' the same on any system locale.
    ''' </summary>
    Private Function ReadClassesTag(ByVal reader As XmlReader) As List(Of N3DClass)


        Dim arReturn As New List(Of N3DClass)
        Try

            Do While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    If reader.LocalName = "class" Then
                        ' A class element without a version attribute makes Single.Parse throw,
                        ' and Load reports that as a mismatch.
                        arReturn.Add(New N3DClass(reader.GetAttribute("class"), Single.Parse(reader.GetAttribute("version"), g_EngCultureInfo)))
                    End If
                ElseIf reader.NodeType = XmlNodeType.EndElement Then
                    If reader.LocalName = "classes" Then
                        Exit Do
                    End If
                End If
            Loop
            Return arReturn
        Catch ex As Exception
            Throw ex
        End Try

    End Function
#End Region

    ''' <summary>
    ''' Looks up this object's runtime type in the shared class list from the last Load and returns
    ''' 0 when it is not listed.
    ''' </summary>
    Protected Function GetVersion() As Single

        ' For non-generic types, FullName matches the Type.ToString value that GetClass writes, so
        ' a saved name finds its own entry.
        Dim v_Type As String = Me.GetType.FullName
        If v_Type IsNot Nothing Then

            For Each m_class As N3DClass In m_Classes
                If m_class.Name = v_Type Then
                    Return m_class.Version
                End If
            Next

        End If
        Return 0

    End Function

    ''' <summary>
    ''' Shared across all instances: Load fills it, and GetVersion reads it while elements are being
    ''' read, so every class in the file can find its own stored version.
    ''' </summary>
    Private Shared m_Classes As List(Of N3DClass)
    ''' <summary>
    ''' Writes the whole file in the layout Load expects. The root is n3d:n3dxml with xsi and tp
    ''' declarations and xsi:type tp:n3dxml, followed by the classes list and then the element
    ''' wrapper around WriteXml's output. The stream is left open for the caller.
    ''' </summary>
    Public Sub Save(ByVal v_Stream As Stream)

        m_Saving = True
        Try
            ' TagSchemaBase must be set by a SetFileTypeSchema override; the base placeholder
            ' leaves it empty.
            If m_FileTypeSchema.TagSchemaBase = "" Then Throw New Exception("File type schema is not defined!")

            If TypeOf (v_Stream) Is FileStream Then
                FilePath = CType(v_Stream, FileStream).Name
            Else
                FilePath = Application.ExecutablePath
            End If
            Dim xw As XmlWriter
            xw = System.Xml.XmlWriter.Create(v_Stream)

            xw.WriteStartDocument()
            xw.WriteStartElement("n3d", "n3dxml", "N3Dv1.N3DXML")
            ' The tp prefix is bound to the file-type schema name, so the tp:n3dxml xsi:type below
            ' resolves back to that name when Load reads it.
            xw.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            xw.WriteAttributeString("xmlns", "tp", Nothing, m_FileTypeSchema.SchemaType.SchemaName)
            xw.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "tp:n3dxml")

            'Write - 5 - Classes
            xw.WriteStartElement("classes", "N3Dv1.N3DXML")
            ' The classes list must come before the element, because Load reads it first to build
            ' the schema set it validates with.
            WriteClasses(xw)
            xw.WriteEndElement()
            xw.WriteStartElement("element", "N3Dv1.N3DXML")

            'Write - 7 - Write the main Element
            WriteXml(xw)

            xw.WriteEndElement() 'element N3DXML
            xw.WriteEndElement() 'type : Main
            xw.WriteEndDocument()
            xw.Close()

        Catch ex As Exception
            Throw ex
        Finally
            ' The Saving flag is reset here even when writing throws.
            m_Saving = False
        End Try

    End Sub
    ''' <summary>
    ''' FileMode.Create truncates an existing file. The stream is closed in Finally even if Save
    ''' throws.
    ''' </summary>
    Public Sub Save(ByVal v_FilePath As String)
        Dim v_Stream As IO.FileStream = Nothing
        Try
            v_Stream = New FileStream(v_FilePath, FileMode.Create)
            Save(v_Stream)
        Catch ex As Exception
            Throw ex
        Finally
            If v_Stream IsNot Nothing Then v_Stream.Close()
            v_Stream = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Set the Main Tag of this file for reading and writing the file
    ''' </summary>
    ''' <param name="v_MainElementTag">Tag Name of the main element.</param>
    ''' <param name="v_MainElementPrefix"></param>
    ''' <param name="v_MainElementNS">The Namespace of this XmlElement</param>
    ''' <param name="v_XSITypeValue">The value of XSITypeAttribute</param>
    ''' <param name="v_XSITypePrefix">The Prefix of XSITypeAttribute</param>
    ''' <param name="v_MainElementWriteClass">Class Attribute of this element must write or not</param>
    Protected Overridable Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, _
                                               ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, _
                                               ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' Overwrites all six main-element settings.
        m_FileTypeSchema.setMainElement(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, _
                                        v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)

    End Sub

#Region "Write Functions"

    ''' <summary>
    ''' Writes the main element. After SetWriterMainTag runs, it writes the start tag, then the
    ''' namespace declarations, the xsi:type value, the optional class attribute and the attributes
    ''' from WriteAttributes, then the children from WriteXml_NextSibling and the end tag.
    ''' Attributes have to come before any child content, because XmlWriter cannot add attributes
    ''' once content has started.
    ''' </summary>
    Public Overridable Sub StandardWriterXML(ByVal writer As XmlWriter)

        'Write - 0 - Set Tag of the main element
        SetWriterMainTag("", "", "", "", "", False)

        'Write - 1 - Start main Element and xsi:noNamespaceSchemaLocation
        If m_FileTypeSchema.MainElementPrefix <> "" Then
            ' With a prefix the element is written as prefix:tag; without one it is written in the
            ' namespace with no prefix.
            writer.WriteStartElement(m_FileTypeSchema.MainElementPrefix, m_FileTypeSchema.MainElementTag, m_FileTypeSchema.MainElementNS)
        Else
            writer.WriteStartElement(m_FileTypeSchema.MainElementTag, m_FileTypeSchema.MainElementNS)
        End If

        'Write - 5 - Write Schemas
        WriteSchemasForWriter(writer)

        'Write - 6 - Write or Read Attributes
        Dim v_element As N3DXMLAttribute

        ' Binds XSITypePrefix to the newest schema's name. When no schema matches, the default
        ' structure has a Nothing name, which equals an empty string in VB, and the declaration is
        ' skipped.
        If GetN3DSchemaByVersion(GetMaxVersion).SchemaName <> "" Then
            writer.WriteAttributeString("xmlns", m_FileTypeSchema.XSITypePrefix, Nothing, GetN3DSchemaByVersion(GetMaxVersion).SchemaName)
        End If

        If m_FileTypeSchema.XSITypeValue <> "" Then
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", m_FileTypeSchema.XSITypeValue)

        End If

        ' The class attribute is the runtime type name, which Load passes to CreateElement when it
        ' is asked to build the instance.
        If m_FileTypeSchema.MainElementWriteClass Then
            writer.WriteAttributeString("class", Me.GetType.ToString())
        End If

        ' Attributes come out in the collection's order, so a name that was added again appears
        ' last.
        Dim attributes As New N3DXMLAttributes
        WriteAttributes(attributes)
        For Each element As N3DXMLAttribute In attributes
            v_element = CType(element, N3DXMLAttribute)
            writer.WriteStartAttribute(v_element.Name)
            writer.WriteValue(v_element.Value)
            writer.WriteEndAttribute()
        Next
        attributes.Dispose()

        'Write - 7 - customized sub classes ...
        WriteXml_NextSibling(writer)

        'Write - 8 - End Main Element
        writer.WriteEndElement()

    End Sub
    ''' <summary>
    ''' IXmlSerializable entry point; it delegates to StandardWriterXML.
    ''' </summary>
    Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
        StandardWriterXML(writer)
    End Sub
    ''' <summary>
    ''' Hook for derived classes to add attributes for the main element; the base version adds none.
    ''' </summary>
    Friend Overridable Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)

    End Sub
    ''' <summary>
    ''' Hook for derived classes to write child elements after the attributes; the base version
    ''' writes none.
    ''' </summary>
    Protected Overridable Sub WriteXml_NextSibling(ByVal writer As XmlWriter)

    End Sub

    ''Private used for writing Schemas By WriteXml
    Private Sub WriteSchemasForWriter(ByVal writer As XmlWriter)

        ' Uses the newest version's schema, and declares a prefix only when PrefixForWriter is not
        ' empty.
        Dim v_N3DSchemaType As N3DSchemaType = GetN3DSchemaByVersion(GetMaxVersion)
        If v_N3DSchemaType.PrefixForWriter <> "" Then
            writer.WriteAttributeString("xmlns", v_N3DSchemaType.PrefixForWriter, Nothing, v_N3DSchemaType.SchemaName)
        End If
        ' Inner schemas each get their own prefix declaration under the same rule.
        If v_N3DSchemaType.InnerSchemas IsNot Nothing Then
            For Each m_inner As N3DSchemaType In v_N3DSchemaType.InnerSchemas
                If m_inner.PrefixForWriter <> "" Then
                    writer.WriteAttributeString("xmlns", m_inner.PrefixForWriter, Nothing, m_inner.SchemaName)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Writes one class element for each distinct name and version pair gathered by GetClasses.
    ''' Example: two objects of one type at version 1 give one entry, while the same type at
    ''' versions 1 and 2 gives two.
    ''' </summary>
    Private Sub WriteClasses(ByVal writer As XmlWriter)

        Dim v_ReturnClass As New Collection
        Dim v_ClassList As New List(Of N3DClass)

        ' The Collection is filled by this object's GetClasses, which overrides can extend with
        ' the classes of nested elements.
        GetClasses(v_ReturnClass)

        For Each m_class As N3DClass In v_ReturnClass

            Dim v_bCanAdd As Boolean = False
            ' The flag turns True when an equal pair is already listed, and the pair is then
            ' skipped.
            For Each v_class As N3DClass In v_ClassList
                If m_class.Name = v_class.Name And m_class.Version = v_class.Version Then
                    v_bCanAdd = True
                    Exit For
                End If
            Next
            If Not v_bCanAdd Then v_ClassList.Add(m_class)

        Next

        For Each m_class As N3DClass In v_ClassList
            writer.WriteStartElement("class", "N3Dv1.N3DXML")
            writer.WriteAttributeString("class", m_class.Name)
            ' The version is written in g_EngCultureInfo so that ReadClassesTag can parse it
            ' whatever the machine's culture.
            writer.WriteAttributeString("version", m_class.Version.ToString(g_EngCultureInfo))
            writer.WriteEndElement()
        Next

        v_ReturnClass.Clear()
        v_ClassList.Clear()

    End Sub


#End Region

    ''' <summary>
    ''' Adds this object's class to the collection. The key is the object's hash code, and
    ''' Collection.Add throws when a key is already present.
    ''' </summary>
    Public Overridable Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)

        v_colClass.Add(GetClass, CStr(GetHashCode))

    End Sub
    ''' <summary>
    ''' Pairs the runtime type name with the newest registered schema version, which is -1 when no
    ''' schemas are registered.
    ''' </summary>
    Public Function GetClass() As N3DClass

        Dim v_Class As New N3DClass(Me.GetType.ToString, GetMaxVersion)
        Return v_Class

    End Function

End Class
