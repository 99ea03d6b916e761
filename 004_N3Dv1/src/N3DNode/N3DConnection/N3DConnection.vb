Option Explicit On

Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DBRDF
Imports N3Dv1.N3DException
Imports N3Dv1.N3DElement

Namespace N3DNode.N3DConnection

#Region "BaseBRDF"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public Class BaseBRDF
        Inherits BaseConnection(Of N3DBRDF.BaseBRDF)

        ''' <summary>
        ''' The typed connection classes only fix T. All linking, value and XML behaviour comes from
        ''' BaseConnection(Of T).
        ''' </summary>
        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region "BaseBRDFD"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public Class BaseBRDFD
        Inherits BaseConnection(Of N3DBRDF.BaseBRDFD)

        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class

#End Region

#Region "BaseBRDFS"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public Class BaseBRDFS
        Inherits BaseConnection(Of N3DBRDF.BaseBRDFS)

        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region "BaseCamera"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public Class BaseCamera
        Inherits BaseConnection(Of N3DInstance.BaseCamera)

        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region "BaseConnection"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    <System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    Public MustInherit Class BaseConnection
        Inherits BaseElement

        'Impostata dal loader
        'L'ID del connection al quale è linkata
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Per parametri del filtro che sono Nodi
        'Struttura usata durante il load
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

#Region "LoadDataType"
        ''' <summary>
        ''' This holds the raw id and link attributes captured in ReadAttributes, before the links
        ''' are resolved.
        ''' </summary>
        Friend Structure LoadDataType
            Public ID As String
            Public Link As String
            Public Sub New(ByVal v_ID As String, ByVal v_Link As String)
                ID = v_ID
                Link = v_Link
            End Sub
        End Structure

        <System.ComponentModel.Browsable(False)>
        Friend Property LoadData() As LoadDataType
            Get
                Return m_LoadData
            End Get
            Set(ByVal Value As LoadDataType)
                m_LoadData = Value
            End Set
        End Property
#End Region

        'Nome (Chiave) anche per i link dello schema
        'NOTA se si cambia il nome cambiano anche le connections e i link dello schema!!!
        <System.ComponentModel.Browsable(False)>
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal Value As String)
                MyBase.Name = Value
            End Set
        End Property

        ''' <summary>
        ''' This event is raised for link changes on this connection and, through the WithEvents
        ''' handler, on any connection it is linked to. Source is always the connection whose link
        ''' changed.
        ''' </summary>
        Public Event onLinked(ByVal Source As BaseConnection)
        Protected WithEvents m_LinkedConnection As BaseConnection
        Protected m_Node As BaseNode
        'Parent delle connessioni
        Protected m_ParentConnections As BaseConnections
        '
        Protected m_ParentNameSpace As N3DXML.N3DNameSpace
        ' Determina se lo schema possa causare un flusso di elaborazione
        ' es.:schema luce deve contenere una funzione Elaborate(), che la luce usa
        ' per illuminare la scena
        Protected m_CanFlow As Boolean

        'x l'UI (Ex.: usarle in Connection nell'elenco dei params)
        Private m_LoadData As LoadDataType

        'Determina se occorre nascondere la connection dal PropertyGrid
        Protected m_Hide As Boolean

        'Serve nel caso la connessione venga Linkata il vecchio valore della connessione
        Protected MustOverride Sub BeforeLinked(ByVal NewLink As BaseConnection)

#Region "Constructor"
        ''' <summary>
        ''' m_Node is set before Initialize and cannot be changed afterwards. It is the node
        ''' registered as a client of the linked connection's node.
        ''' </summary>
        Public Sub New(ByVal v_Node As BaseNode)
            Call modNow3D.Initialize()
            m_Node = v_Node
            Call Initialize()
        End Sub

        Private Sub Initialize()
            Try
                ' Every connection starts with "Connection" as both name and key until a real key
                ' is given.
                m_Name = "Connection"
                m_OldKey = m_Name
                m_strKey = m_Name

                m_CanFlow = True
                m_Hide = False
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Clear"
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' Initialize resets name, key, CanFlow and Hide only. It does not touch the link
                ' or the node.
                Call Initialize()
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Dispose"

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                ' This removes this node from the linked node's clients. The m_Disposed check
                ' keeps RemoveClient from running a second time.
                If Not m_LinkedConnection Is Nothing Then
                    If m_LinkedConnection.Node IsNot Nothing Then
                        m_LinkedConnection.Node.RemoveClient(Node)
                    End If
                    m_LinkedConnection = Nothing
                End If
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#End Region

#Region "Proprieta'"
        'Parent delle connessioni
        <System.ComponentModel.Browsable(False)>
        Public Property ParentConnections() As BaseConnections
            Get
                Return m_ParentConnections
            End Get
            Set(ByVal Value As BaseConnections)
                m_ParentConnections = Value
            End Set
        End Property

        'Determina se lo schema possa causare un flusso di elaborazione
        <System.ComponentModel.Browsable(False)>
        Public Property CanFlow() As Boolean
            Get
                Return m_CanFlow
            End Get
            Set(ByVal Value As Boolean)
                m_CanFlow = Value
            End Set
        End Property

        'Determina se occorre nascondere la connection dal PropertyGrid
        <System.ComponentModel.Browsable(False)>
        Public Property Hide() As Boolean
            Get
                Return m_Hide
            End Get
            Set(ByVal Value As Boolean)
                m_Hide = Value
            End Set
        End Property

        'Creato nel loader usato dallo schema del nodo che a un elemento
        'che deve essere prelevato dalle dll presenti in locale con una determinata versione (release, build)
        <System.ComponentModel.Browsable(False)>
        Public Property ParentNameSpace() As N3DXML.N3DNameSpace
            Get
                Return m_ParentNameSpace
            End Get
            Set(ByVal Value As N3DXML.N3DNameSpace)
                m_ParentNameSpace = Value
            End Set
        End Property

        'Nodo che contiene la  Connection
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Node() As BaseNode
            Get
                Return m_Node
            End Get
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overridable Property LinkedConnection() As BaseConnection
            Get
                Return m_LinkedConnection
            End Get
            Set(ByVal Value As BaseConnection)
                ' BeforeLinked must run while m_LinkedConnection still holds the old link, because
                ' it decides from the old link whether to save or restore the value.
                Call BeforeLinked(Value)
                'se Ste quella attuale, toglila dalla lista, senno ne accumula quante
                'volte setti la connection (kE' come se settasse il nodo come client)
                If Not m_LinkedConnection Is Nothing Then
                    If m_LinkedConnection.Node IsNot Nothing Then
                        m_LinkedConnection.Node.RemoveClient(Node)
                    End If
                End If
                m_LinkedConnection = Value
                'aggiungi il nodo come client
                If Not m_LinkedConnection Is Nothing Then
                    If m_LinkedConnection.Node IsNot Nothing Then
                        m_LinkedConnection.Node.AddClient(Node)
                    End If
                End If
                ' The event is raised on every assignment, including Nothing and re-setting the
                ' same link.
                RaiseEvent onLinked(Me)
            End Set
        End Property

#End Region
#Region "Private"
        ''' <summary>
        ''' This re-raises with the original Source, so a link change anywhere up a chain reaches
        ''' every connection reading from it and its BaseConnections.
        ''' </summary>
        Private Sub m_LinkedConnection_onLinked(ByVal Source As BaseConnection) Handles m_LinkedConnection.onLinked
            RaiseEvent onLinked(Source)
        End Sub
#End Region

#Region "Friend"
        ''' <summary>
        ''' This lets code in the assembly raise onLinked without changing the link.
        ''' </summary>
        Friend Sub Fire_onLinked(ByVal Source As BaseConnection)
            RaiseEvent onLinked(Source)
        End Sub

#End Region
    End Class
#End Region

#Region "BaseConnection(Of T)"
    '*************************************************************************************************
    '*************************************************************************************************
    '*************************************************************************************************
    '*************************************************************************************************
    <System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
    Public MustInherit Class BaseConnection(Of T)
        Inherits BaseConnection

        'x l'UI (Ex.: usarle in Connection nell'elenco dei params)
        Public Event onBeforeValueChange(ByVal Source As Object, ByVal OldValue As T, ByRef NewValue As T)
        Public Event onValueChanged()

        Protected m_Value As T
        Protected m_OldValue As T
        Protected m_bLinkable As Boolean


        ''' <summary>
        ''' The connection is linkable by default. The two-argument overload can create one that
        ''' refuses links.
        ''' </summary>
        Public Sub New(ByVal v_Node As BaseNode)
            MyBase.New(v_Node)
            m_bLinkable = True
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        Public Sub New(ByVal v_Node As BaseNode, ByVal v_Linkable As Boolean)
            MyBase.New(v_Node)
            m_bLinkable = v_Linkable
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Name = "Connection"
                m_OldKey = m_Name
                m_strKey = m_Name


            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Call Initialize()
            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#Region "Properties"
        <System.ComponentModel.Browsable(False)>
        Public Shadows Property LinkedConnection() As BaseConnection(Of T)
            Get
                Return CType(m_LinkedConnection, BaseConnection(Of T))
            End Get
            Set(ByVal Value As BaseConnection(Of T))
                ' A non-linkable connection always unlinks instead. If it was linked, BeforeLinked
                ' then restores its old value.
                If m_bLinkable Then
                    MyBase.LinkedConnection = Value
                Else
                    MyBase.LinkedConnection = Nothing
                End If
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Linkable() As Boolean
            Get
                Return m_bLinkable
            End Get
        End Property

        'Occorre x il Config(per WinForm.ConnectorUI) e deselect
        <System.ComponentModel.RefreshPropertiesAttribute(System.ComponentModel.RefreshProperties.Repaint)> _
        Public Property Value() As T
            Get
                ' The getter goes through GetValue, so a linked connection runs its source's
                ' elaboration on every read.
                Return GetValue()
            End Get
            Set(ByVal Value As T)
                SetValue(Value)
            End Set
        End Property

        <System.ComponentModel.Browsable(False)>
        Public Overloads ReadOnly Property OldValue() As T
            Get
                Return m_OldValue
            End Get
        End Property
#End Region

#Region "Method"
        ''' <summary>
        ''' The first link saves m_Value into m_OldValue, and unlinking restores it. Switching from
        ''' one link to another touches neither, so the value saved before the first link survives.
        ''' Unlinking when already unlinked just re-saves the current value.
        ''' </summary>
        Protected Overrides Sub BeforeLinked(ByVal NewLink As BaseConnection)
            'Ripristina il valore della connessione
            ' 1 da una connessione
            ' 2 imposta un valore da parte dell'utente
            If (NewLink Is Nothing Or Not m_bLinkable) And Not m_LinkedConnection Is Nothing Then
                m_Value = m_OldValue
            ElseIf m_LinkedConnection Is Nothing Then
                'e' una nuova connnessione,memorizza il vecchio valore
                m_OldValue = m_Value
            End If
        End Sub

        'scatena l'evento passando il Value correntamente settato dal programmatore
        Public Overridable Sub SetValue(ByVal myValue As T)
            ' Handlers receive NewValue ByRef and may replace it. Whatever they leave there is the
            ' value stored.
            RaiseEvent onBeforeValueChange(Me, m_Value, myValue)
            ' On a linked connection this is overwritten by the next GetValue.
            m_Value = myValue
            RaiseEvent onValueChanged()
        End Sub

        'Usato più che altro dal loader e nell'UI (Config x l'inizializzazione)
        Public Overridable Sub SetValueFromString(ByVal Value As String)
            ' The current value acts as the parser, so a Nothing value or a T without
            ' IParseable(Of T) ignores the string. g_EngCultureInfo matches the culture used by
            ' WriteAttributes.
            If TypeOf (Me.Value) Is IParseable(Of T) Then
                Call SetValue(CType(Me.Value, IParseable(Of T)).Parse(Value, g_EngCultureInfo))
            End If
        End Sub


        Public Overridable Function GetValue() As T
            'Siapre una connessione
            If Not m_LinkedConnection Is Nothing Then
                ' m_Value becomes a copy of the source's elaborated value. The value from before
                ' linking stays in m_OldValue.
                m_Value = CType(m_LinkedConnection, BaseConnection(Of T)).GetValueElaborated()
            End If
            Return m_Value
        End Function


        'La connections Factory e' una facility di GetValueElaborated(), richiede
        'una Elaborazione.
        'ATTENZIONE:TUTTI i riferimenti ai Nodi deve puntare solo ai nodi originali non
        'a quelli Factory (nuovi elementi creati nella connection Factory)
        'Solo i parametri della connection possono puntare solo a parametri presenti nella connections originali

        'ATTENZIONE: Ocio il FunctionInstance.Variable() deve puntare
        'solo a Variabili delle function non di istanze Factory sennò va in loop
        Friend Overridable Function GetValueElaborated() As T
            ' This runs the owning node's elaboration before returning m_Value. With m_Node
            ' Nothing the call throws NullReferenceException.
            m_Node.GetElaboration()
            Return m_Value
        End Function

        Public Function ConnectionIsLinked() As Boolean
            Dim res As Boolean = False
            If Not m_LinkedConnection Is Nothing Then
                res = True
            End If
            Return res
        End Function
#End Region

#Region "Schemas"
        Public Overrides Function GetSchema() As System.Xml.Schema.XmlSchema
            Return Nothing
        End Function

#Region "Write"
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            Dim strNameSpace As String = ""
            Call GetElementAttributes(Nothing, strNameSpace)
            ' The element tag is the connection's Key, and the namespace comes from
            ' GetElementAttributes. The tag and namespace arguments passed in are not used.
            MyBase.SetWriterMainTag(Key, "", strNameSpace, "", "map", False)
        End Sub

        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)

            ' id is this object's hash code. A connection linked to it writes that same number as
            ' its link, and ReadAttributes queues the pair in a LoadingLink.
            Attributes.Add(New N3DXML.N3DXMLAttribute("id", Me.GetHashCode().ToString))

            Select Case GetWriteNodeCheckValue()
                Case WriteNodeCheckValue.Value
                    ' An unlinked connection writes its own value, formatted with g_EngCultureInfo
                    ' when the value is IFormattable. A Nothing value writes no value attribute.
                    If Not m_Value Is Nothing Then
                        If TypeOf (Me.m_Value) Is IFormattable Then
                            Attributes.Add(New N3DXML.N3DXMLAttribute("value", CType(Me.m_Value, IFormattable).ToString("", g_EngCultureInfo)))
                        Else
                            Attributes.Add(New N3DXML.N3DXMLAttribute("value", Me.m_Value.ToString))
                        End If
                    End If
                Case WriteNodeCheckValue.Link
                    ' A linked connection writes only the link, not its current or saved value.
                    Attributes.Add(New N3DXML.N3DXMLAttribute("link", Me.m_LinkedConnection.GetHashCode().ToString))
            End Select
        End Sub

        'Determina cosa scrivere (valore interno, link o una SubConnection(Nodo a cascata))
        Private Enum WriteNodeCheckValue
            Value
            Link
            SubConnection
        End Enum

        'Determina cosa scrivere (valore interno, link o una SubConnection(Nodo a cascata))
        Private Function GetWriteNodeCheckValue() As WriteNodeCheckValue
            If m_LinkedConnection Is Nothing Then
                Return WriteNodeCheckValue.Value
            Else
                Return WriteNodeCheckValue.Link
            End If
        End Function

        '''''''''''''''''''''''''''''''''''''''''''''''
        'Per appendere corettamente lo schema X renderlo 
        'usabile anche in altri progetti bisogna usare lo schema del
        'ConnectionsTag Nodi che lo possiede id propietario della connection 
        'es.Nodo Plane ConnectionsTag N3Dv1.N3DNode.Connections.Plane(relativo schema Nodo)
        'Nota:se il Nodo padre è Nothing significa che il parento e' la connections di un param della Function
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Sub GetElementAttributes(ByRef objParentNode As BaseNode, ByRef strNameSpace As String)

            ' The namespace comes from the owning node's ConnectionsTag schema, then
            ' m_ParentNameSpace, then "N3Dv1.N3DNode.Connections". Without a parent node,
            ' m_ParentNameSpace must be set or this throws NullReferenceException.
            If ParentConnections Is Nothing Then
                objParentNode = Nothing
            Else
                objParentNode = ParentConnections.ParentNode
            End If


            'if it isn't a filter then it is a function
            If objParentNode Is Nothing Then
                If m_ParentNameSpace.NameSpace <> "" Then
                    strNameSpace = m_ParentNameSpace.NameSpace
                Else
                    'se m_ParentNameSpace e' vuoto allora la connection e' xx un parametro
                    'e lo schema inglobato(risp al parent della connections)
                    'è stato incollato al parent della connections
                    strNameSpace = "N3Dv1.N3DNode.Connections"
                End If
            Else
                strNameSpace = objParentNode.ConnectionsTag.SchemaName
            End If
        End Sub
#End Region

#Region "Read"
        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            ' The reader matches the element by Key, mirroring SetWriterMainTag.
            MyBase.SetReaderMainTag(Key)
        End Sub

        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)

            Select Case LocalName
                Case "in"
                Case "out"
            End Select

        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            Dim ValueString As String

            If Not Attributes.Contains("value") Then
                ValueString = Attributes.Read("value", False)
                'Ex.Object che funge da connection ma che non ha propieta' value
                'In questo caso Non ho valore X l'attributo value
                If Not ValueString Is Nothing Then
                    Call SetValueFromString(ValueString)
                End If
            End If

            ' The id/link pair is kept in LoadData and queued in the shared m_LoadingLinks list.
            ' Resolution is tried by id first, then by link.
            Dim id As String = Attributes.Read("id", False)
            Dim link As String = Attributes.Read("link", False)
            Me.LoadData = New LoadDataType(id, link)

            Dim Item As BaseElement.LoadingLink = New BaseElement.LoadingLink(Me, id, link)
            BaseElement.m_LoadingLinks.Add(Item)

            'serve x quelle schema senza subnode
            'Se connectoins e' Factory allora cerca xx ID perche' lbl item init da staticParams avra' un id 
            'qui verrano linkate tutte le connetions che occorre Linkare itmes + params funtion (interi raggruppati)
            If Not IsNothing(Item) Then
                Call CheckLoadingLinkByID(Item)
            End If

            'X quelle che sono variabili
            'qui verrano Linkate le Connection che devono puntare a Dante degli item
            If Not IsNothing(Item) Then
                Call CheckLoadingLinkByLink(Item)
            End If

            ' Base attributes are read only after link resolution has been attempted.
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

#End Region

    End Class
#End Region

#Region "BaseConnections"
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
'*************************************************************************************************
    Public NotInheritable Class BaseConnections
        Inherits BaseElements
        Implements System.ComponentModel.ICustomTypeDescriptor

        ''' <summary>
        ''' This collects onLinked from every connection added through Add.
        ''' </summary>
        Public Event onLinked(ByVal Source As BaseConnection)

        Private m_ParentConnection As BaseConnection
        Private m_ParentNode As BaseNode

#Region "Constructor"
        ''' <summary>
        ''' A collection belongs either to a node or to a connection, and the other parent stays
        ''' Nothing.
        ''' </summary>
        Public Sub New(ByVal v_ParentNode As BaseNode)
            m_ParentNode = v_ParentNode
            Call modNow3D.Initialize()
            Call Clear()
        End Sub

        Public Sub New(ByVal v_ParentConnection As BaseConnection)
            m_ParentConnection = v_ParentConnection
            Call modNow3D.Initialize()
            Call Clear()
        End Sub
#End Region

#Region "Properies"
        'NOTA:value puo anche essere Nothing se di tipo classe astratta
        'Proprieta'  PADRE della connetions

        'se la connections e' di un Nodo
        Public Property ParentConnection() As BaseConnection
            Get
                Return m_ParentConnection
            End Get
            Set(ByVal Value As BaseConnection)
                m_ParentConnection = Value
            End Set
        End Property

        'Proprietà per il Nodo a cui la Connessione appartiene
        Public Property ParentNode() As BaseNode
            Get
                Return m_ParentNode
            End Get
            Set(ByVal Value As BaseNode)
                m_ParentNode = Value
            End Set
        End Property


        'A sua volta ogni elemento di tipo BaseConnection è un Property IParseable(se è IParseable)
        'Required(sempre non implementato) per accedere all'Item dell'Elements
        ' ATTENZIONE:Serve anche al PropertyGrid x il nome delle Propery
        Default Public Shadows ReadOnly Property Item(ByVal strKey As String) As BaseConnection
            Get
                ' The PropertyGrid reads property names through this indexer, which casts the base
                ' item to BaseConnection.
                Return CType(MyBase.Item(strKey), BaseConnection)
            End Get
        End Property

        Default Public Shadows ReadOnly Property Item(ByVal iIndex As Integer) As BaseConnection
            Get
                Return CType(MyBase.Item(iIndex), BaseConnection)
            End Get
        End Property
#End Region

#Region "Methods"
        Public Shadows Function Add(ByRef objConnection As BaseConnection, Optional ByRef sKey As String = "", Optional ByVal bHide As Boolean = False) As BaseConnection
            Dim Connection As BaseConnection
            Try
                ' An empty key becomes "Connection". sKey is ByRef, so the caller sees the
                ' replacement.
                If sKey = "" Then
                    sKey = "Connection"
                End If

                'nome del campo che contieni la connection
                objConnection.ParentConnections = Me
                ' bHide can only hide. A connection already marked hidden stays hidden.
                If Not objConnection.Hide Then
                    objConnection.Hide = bHide
                End If
                ' Each call attaches one more handler, so adding the same object twice raises
                ' onLinked twice.
                AddHandler objConnection.onLinked, AddressOf Delegate_onLinked
                Connection = CType(MyBase.Add(objConnection, sKey), BaseConnection)

            Catch ex As System.Exception
                Throw New N3DException.Exception(ex)
            End Try
            Return Connection
        End Function

        Private Sub Delegate_onLinked(ByVal Source As BaseConnection)
            RaiseEvent onLinked(Source)
        End Sub

#End Region

#Region "Implements System.ComponentModel.ICustomTypeDescriptor"
        Public Function GetClassName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetClassName
            Return System.ComponentModel.TypeDescriptor.GetClassName(Me, True)
        End Function
        Public Function GetAttributes() As System.ComponentModel.AttributeCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetAttributes
            Return System.ComponentModel.TypeDescriptor.GetAttributes(Me, True)
        End Function
        Public Function GetComponentName() As String Implements System.ComponentModel.ICustomTypeDescriptor.GetComponentName
            Return System.ComponentModel.TypeDescriptor.GetComponentName(Me, True)
        End Function
        Public Function GetConverter() As System.ComponentModel.TypeConverter Implements System.ComponentModel.ICustomTypeDescriptor.GetConverter
            Return System.ComponentModel.TypeDescriptor.GetConverter(Me, True)
        End Function
        Public Function GetDefaultEvent() As System.ComponentModel.EventDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultEvent
            Return System.ComponentModel.TypeDescriptor.GetDefaultEvent(Me, True)
        End Function
        Public Function GetDefaultProperty() As System.ComponentModel.PropertyDescriptor Implements System.ComponentModel.ICustomTypeDescriptor.GetDefaultProperty
            Return System.ComponentModel.TypeDescriptor.GetDefaultProperty(Me, True)
        End Function
        Public Function GetEditor(ByVal editorBaseType As System.Type) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetEditor
            Return System.ComponentModel.TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function
        Public Function GetEvents(ByVal attributes() As System.Attribute) As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
            Return System.ComponentModel.TypeDescriptor.GetEvents(Me, attributes, True)
        End Function
        Public Function GetEvents() As System.ComponentModel.EventDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetEvents
            Return System.ComponentModel.TypeDescriptor.GetEvents(Me, True)
        End Function
        Public Function GetPropertyOwner(ByVal pd As System.ComponentModel.PropertyDescriptor) As Object Implements System.ComponentModel.ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

        ''' <summary>
        ''' The attribute filter is ignored. The grid always gets one descriptor per connection.
        ''' </summary>
        Public Overloads Function GetProperties(ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
            Return GetProperties()
        End Function
        'Ricorsiva:Ritorna tutte le property X il PropertyGrid XML
        Public Overloads Function GetProperties() As System.ComponentModel.PropertyDescriptorCollection Implements System.ComponentModel.ICustomTypeDescriptor.GetProperties
            Dim Properties As System.ComponentModel.PropertyDescriptorCollection
            Properties = New System.ComponentModel.PropertyDescriptorCollection(Nothing)

            ' Positions run from 1 to Count, so each descriptor is built with a 1-based index.
            For iIndex As Integer = 1 To m_colElement.Count
                Dim IProperty As ConnectionPropertyDescriptor = New ConnectionPropertyDescriptor(Me, iIndex)
                Properties.Add(IProperty)
            Next
            Return Properties
        End Function
#End Region

#Region "Schemas"
#Region "Write"
        Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)
            Dim Connection As BaseConnection
            For Each Connection In m_colElement
                ' Hidden connections are not written, so on load they keep whatever value they
                ' already hold.
                If Not Connection.Hide Then
                    Connection.WriteXml(writer)
                End If
            Next
        End Sub
#End Region

#Region "Read"
        'Lettura parent Tag delle Connection
        Public Overrides Sub StandardReadXML(ByVal reader As System.Xml.XmlReader)
            Dim Connection As BaseConnection

            Try
                'Postiziona reader sul prossimo nodo (x saltare il tag del Dato(Parent) Connections)
                'altrimenti legge prima parent fa un altro RasReader.. il parent e' array ne legge piu' di uno
                reader.Read()

                'XX tutte le connections
                While reader.Read()     'Legge oltre i child posizionandoli in Read
                    'porta il reader sul nodo figlio della connection
                    If (reader.NodeType = Xml.XmlNodeType.Element) Then
                        ' Each child element name must be an existing connection key, or the read
                        ' throws "Key connection wrong!". ReadSubtree keeps a connection from
                        ' reading past its own element.
                        Dim LocalName As String = reader.LocalName
                        Try
                            Connection = CType(m_colElement(LocalName), BaseConnection)
                        Catch e As System.Exception
                            Throw New System.Exception("Key connection wrong!")
                        End Try

                        'legge i dati dal figlio componendoli nel Dato giusto(indicato dalla chiave stessa della Connessione)
                        Connection.ReadXml(reader.ReadSubtree())
                    End If
                End While

                'Posiziona reader sul prossimo dato
                reader.Close()
            Catch ex As System.Exception
                Throw ex
            End Try
        End Sub
#End Region
#End Region
    End Class
#End Region

End Namespace
