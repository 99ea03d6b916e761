' Base for map nodes: each map has one input connection whose value is read during rendering,
' scaled by an intensity, optionally flipped, and returned by Get_Value. When the input is linked,
' the onLinked handler walks the upstream graph and collects every RenderSession input it finds.
' Get_Value pushes the current session into each of those inputs before pulling the input value,
' then hands that value and the intensity to the subclass's ApplyMapAttributes. Changes surface as
' onMapValueChanged and onConnectionLinkUpdated. Intensity is saved and loaded as an XML
' attribute, and MapConverter builds the one-line summary a property grid shows.
Namespace N3DMap
    ''' <summary>
    ''' This untyped layer holds only state shared by all maps; BaseMap(Of T) supplies the typed
    ''' input and the value computation, and the TypeConverter makes grids show a map through
    ''' MapConverter.
    ''' </summary>
    <ComponentModel.TypeConverter(GetType(MapConverter))> _
    <N3DXML.FileSchema("N3Dv1.N3DXML.Map")> _
    Public MustInherit Class [BaseMap]
        Inherits N3Dv1.N3DNode.BaseNode

#Region " Members "
        ''' <summary>
        ''' Multiplier passed to ApplyMapAttributes; Initialize sets it to 1, so a fresh Color or
        ''' Bump map passes its input through unscaled.
        ''' </summary>
        Protected m_Intensity As Single
        ''' <summary>
        ''' When not Flip3D.False, Get_Value multiplies the session's P, N and V by this value
        ''' before handing the session upstream.
        ''' </summary>
        Protected m_Flip As Flip3D
        ''' <summary>
        ''' WithEvents so its onLinked event reaches m_InConnection_onLinked; BaseMap(Of T) assigns
        ''' it together with m_InConnectionT, to the same object.
        ''' </summary>
        Protected WithEvents m_InConnection As N3Dv1.N3DNode.N3DConnection.BaseConnection
        Protected m_TypeRenderSession As Type = GetType(N3Dv1.N3DNode.N3DConnection.RenderSession)
        ''' <summary>
        ''' RenderSession inputs found upstream of the linked node, rebuilt from empty on each link
        ''' change and fed by Get_Value; zero-length rather than Nothing after Initialize, so the
        ''' loops over it simply run zero times when nothing is linked.
        ''' </summary>
        Protected m_arRenderSessionConnections As N3Dv1.N3DNode.N3DConnection.RenderSession()
        Protected m_ParentMaps As Maps
        ''' <summary>
        ''' Supplies the prefix and namespace used by SetWriterMainTag, so it must be assigned
        ''' before the map is written.
        ''' </summary>
        Protected m_ParentNameSpace As N3DXML.N3DNameSpace
        ''' <summary>
        ''' Emptied at the start of every StandardWriterXML call, so entries from an earlier save do
        ''' not carry into the next one.
        ''' </summary>
        Private m_arNodesSaved As Collection
#End Region

#Region " Events "
        Public Event onConnectionLinkUpdated(ByVal Source As N3Dv1.N3DNode.N3DConnection.BaseConnection)
        Public Event onMapValueChanged()
#End Region

#Region " Constructor "
        Public Sub New()
            ' Runs before the map's own defaults; BaseMap(Of T) and the concrete maps call it
            ' again in their constructors.
            modNow3D.Initialize()
            Initialize()
        End Sub
#End Region

#Region " Private "
        Private Sub Initialize()
            Try
                m_Intensity = 1
                m_Flip = Flip3D.False
                ' Both keys are copied from m_Name as it is now; concrete maps set the name and
                ' key again afterwards, because their Initialize runs after this one.
                m_OldKey = m_Name
                m_strKey = m_Name
                m_arNodesSaved = New Collection
                ' ReDim to -1 gives a zero-length array, which SetRenderSession then grows one
                ' slot at a time.
                ReDim m_arRenderSessionConnections(-1)
            Catch ex As Exception
                ' Failures are rethrown wrapped in N3DException.Exception, the same pattern each
                ' Initialize and Clear in these maps uses.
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
                ' Base node state is cleared first, then Initialize restores intensity 1,
                ' Flip3D.False, the keys and the empty lists; the input connection itself is left
                ' in place.
                MyBase.Clear()

                Initialize()

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    ' The input connection and the saved-node collection are released only on an
                    ' explicit dispose, but the references are dropped in both cases.
                    m_InConnection.Dispose()
                    If Not m_arNodesSaved Is Nothing Then
                        m_arNodesSaved.Clear()
                    End If
                End If

                m_InConnection = Nothing
                m_arNodesSaved = Nothing
            End If
            ' The base node is disposed after this map's own references are released, and
            ' m_Disposed is set last.
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#Region " Properties "

        ''' <summary>
        ''' Hidden from property grids; reads and writes go straight to the base node's name.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name()
            End Get
            Set(ByVal Value As String)
                MyBase.Name = Value
            End Set
        End Property

        Public Property Intensity() As Single
            Get
                Intensity = m_Intensity
            End Get
            Set(ByVal Value As Single)
                ' Raises onMapValueChanged on every assignment without comparing to the old value,
                ' including the assignment ReadAttributes makes while loading.
                m_Intensity = Value
                RaiseEvent onMapValueChanged()
            End Set
        End Property

        Public Property Flip() As Flip3D
            Get
                Return m_Flip
            End Get
            Set(ByVal Value As Flip3D)
                ' Like Intensity, each assignment raises onMapValueChanged; the new flip takes
                ' effect at the next Get_Value.
                m_Flip = Value
                RaiseEvent onMapValueChanged()
            End Set
        End Property

        <ComponentModel.Browsable(False)> _
        Public Property ParentMaps() As Maps
            Get
                Return m_ParentMaps
            End Get
            Set(ByVal Value As Maps)
                m_ParentMaps = Value
            End Set
        End Property

        <ComponentModel.Browsable(False)> _
        Public Property ParentNameSpace() As N3DXML.N3DNameSpace
            Get
                Return m_ParentNameSpace
            End Get
            Set(ByVal Value As N3DXML.N3DNameSpace)
                m_ParentNameSpace = Value
            End Set
        End Property

        ''' <summary>
        ''' Untyped view of the input; BaseMap(Of T) shadows it with m_InConnectionT, which refers
        ''' to the same object.
        ''' </summary>
        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property InConnection() As N3Dv1.N3DNode.N3DConnection.BaseConnection
            Get
                Return m_InConnection
            End Get
        End Property

        ''' <summary>
        ''' Shown in grids as "Node": ConnectionEditor picks the source, ConnectionConverter shows
        ''' its node name, and Repaint redraws the grid after a change. It reads and writes the
        ''' input's LinkedConnection, so it depends on m_InConnection, which BaseMap(Of T) assigns
        ''' in its constructor.
        ''' </summary>
        <ComponentModel.TypeConverter(GetType(N3DNode.N3DConnection.ConnectionConverter)), _
           ComponentModel.DisplayName("Node"), _
           ComponentModel.DefaultValue(CType(Nothing, Object)), _
           ComponentModel.Editor(GetType(N3DNode.N3DConnection.ConnectionEditor), GetType(Drawing.Design.UITypeEditor)), _
           ComponentModel.RefreshProperties(ComponentModel.RefreshProperties.Repaint)> _
        Public Property InConnectionLinked() As N3Dv1.N3DNode.N3DConnection.BaseConnection
            Get
                Return m_InConnection.LinkedConnection
            End Get
            Set(ByVal value As N3Dv1.N3DNode.N3DConnection.BaseConnection)
                m_InConnection.LinkedConnection = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Friend because Visual Basic allows RaiseEvent only inside the declaring class;
        ''' BaseMap(Of T) calls this when its typed input's value changes.
        ''' </summary>
        Friend Sub FireMapValueChanged()
            RaiseEvent onMapValueChanged()
        End Sub

#End Region

#Region " Private "
        ''' <summary>
        ''' The render-session list is emptied before being refilled from the new source node, so
        ''' nothing collected for a previous source remains; when the link is removed the list stays
        ''' empty.
        ''' </summary>
        Private Sub m_InConnection_onLinked(ByVal Source As N3Dv1.N3DNode.N3DConnection.BaseConnection) Handles m_InConnection.onLinked
            ReDim m_arRenderSessionConnections(-1)
            If Not m_InConnection.LinkedConnection Is Nothing Then
                SetRenderSession(m_InConnection.LinkedConnection.Node)
            End If

            ' Raised after the list is rebuilt, so listeners already see the new set of render
            ' sessions.
            RaiseEvent onConnectionLinkUpdated(Source)
        End Sub

        ''' <summary>
        ''' Depth-first walk up the graph from objNode: each input that is a RenderSession
        ''' connection is appended, and each linked input is followed into its source node. A node
        ''' reached by two paths is visited twice, so its RenderSession inputs are appended twice.
        ''' Passing Nothing ends that branch.
        ''' </summary>
        Private Sub SetRenderSession(ByVal objNode As N3Dv1.N3DNode.BaseNode)
            Dim objConnection As N3Dv1.N3DNode.N3DConnection.BaseConnection
            If Not objNode Is Nothing Then
                For Each objConnection In objNode.InConnections
                    If TypeOf objConnection Is N3Dv1.N3DNode.N3DConnection.RenderSession Then
                        ' ReDim Preserve to the current Length adds one slot: with 0 elements the
                        ' array becomes length 1 and the connection goes to index 0; with 1
                        ' element it becomes length 2 and index 1 is used.
                        ReDim Preserve m_arRenderSessionConnections(m_arRenderSessionConnections.Length)
                        m_arRenderSessionConnections(m_arRenderSessionConnections.Length - 1) = objConnection
                    End If
                    ' The type test and the recursion are independent, so a RenderSession input
                    ' that is itself linked is both collected and followed.
                    If Not objConnection.LinkedConnection Is Nothing Then
                        SetRenderSession(objConnection.LinkedConnection.Node)
                    End If
                Next
            End If
        End Sub
#End Region

#Region " Overrides "
        ''' <summary>
        ''' The map file type pairs the map schema, which has the general N3DXML schema as its inner
        ''' schema, with "N3Dv1.N3DMap.Maps".
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
            Dim v_NewSchema As N3DXML.N3DSchemaType
            Dim v_NewInnerSchema As N3DXML.N3DSchemaType
            v_NewSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DXML.Map", _
                                                   "Schemas/N3Dv1.N3DXML.Map.xsd")
            v_NewSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DXML", _
                                                        "Schemas/N3Dv1.N3DXML.xsd")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)
            SetFileTypeSchema = New N3DXML.N3DFileType(v_NewSchema, "N3Dv1.N3DMap.Maps")
        End Function

        ''' <summary>
        ''' Adds two entries under the same name "N3Dv1.N3DMap.Maps", the 2.0 entry first and then
        ''' the 1.0 entry. Each has the BaseNode schema with prefix "bn" and the Connections schema
        ''' as inner schemas. Color overrides this method without calling it.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            Dim v_NewSchema As N3DXML.N3DSchemaType
            Dim v_NewInnerSchema As N3DXML.N3DSchemaType

            v_NewSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                                   "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                                   Nothing, _
                                                   2.0)
            v_NewSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                        "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                                        Nothing, _
                                                        1.0, _
                                                        "bn")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                        "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)
            Schemas.Add(v_NewSchema)

            ' The 1.0 entry is built without the namespace and version arguments given to the 2.0
            ' entry above.
            v_NewSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd")
            v_NewSchema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)

            v_NewInnerSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd")
            v_NewSchema.InnerSchemas.Add(v_NewInnerSchema)
            Schemas.Add(v_NewSchema)
        End Sub

        Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)
            m_arNodesSaved.Clear()
            MyBase.StandardWriterXML(writer)
        End Sub

        ''' <summary>
        ''' Every argument passed in is ignored. The element is tagged with this node's Key, placed
        ''' in the ParentNameSpace prefix and namespace, and given the xsi type from
        ''' GetXsiTypeAttribute with "map" as the prefix. ParentNameSpace must be set before
        ''' writing.
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            MyBase.SetWriterMainTag(Key, m_ParentNameSpace.Prefix, m_ParentNameSpace.NameSpace, GetXsiTypeAttribute, "map", True)
        End Sub

        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)

            ' Written with g_EngCultureInfo, the same culture ReadAttributes parses with, so the
            ' stored text reads back as the same number.
            Attributes.Add(New N3DXML.N3DXMLAttribute("intensity", m_Intensity.ToString(g_EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' Concrete maps override this to supply the xsi type that SetWriterMainTag writes; Color
        ''' returns "map:color".
        ''' </summary>
        Public Overridable Function GetXsiTypeAttribute() As String
            Return ""
        End Function

        Public Overloads Sub Load(ByVal v_FileName As String)
            ' Delegates to the base loader, passing False as its second argument.
            MyBase.Load(v_FileName, False)
        End Sub

        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            ' Like SetWriterMainTag, this replaces the requested tag with Key, so the element read
            ' must carry this map's key.
            MyBase.SetReaderMainTag(Key)
        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            ' The intensity is set through the property, so loading raises onMapValueChanged, and
            ' the base attributes are read afterwards. Text that is not a number makes
            ' Single.Parse throw, and nothing here catches it.
            Intensity = Single.Parse(Attributes.Read("intensity", True), g_EngCultureInfo)
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' Typed layer that binds the map to a BaseConnection(Of T) input and implements Get_Value;
    ''' subclasses pass the input connection to the constructor and compute the output in
    ''' ApplyMapAttributes.
    ''' </summary>
    <ComponentModel.TypeConverter(GetType(MapConverter))> _
    Public MustInherit Class BaseMap(Of T)
        Inherits BaseMap

#Region " Members "
        ''' <summary>
        ''' Same object as the base m_InConnection, held with its type T; WithEvents so its
        ''' onValueChanged reaches m_InConnection_onValueChanged.
        ''' </summary>
        Private WithEvents m_InConnectionT As N3DNode.N3DConnection.BaseConnection(Of T)
        ''' <summary>
        ''' Raw input value from the last Get_Value; ApplyMapAttributes overrides read it, so it
        ''' must be assigned before they run.
        ''' </summary>
        Protected m_LastConnectionValue As T
        Private m_LastValue As T
#End Region

#Region " Constructor "
        ''' <summary>
        ''' The parameterless base constructor runs first and sets the defaults; the supplied
        ''' connection is installed only after that.
        ''' </summary>
        Public Sub New(ByRef r_InConnection As N3Dv1.N3DNode.N3DConnection.BaseConnection(Of T))
            modNow3D.Initialize()
            Initialize(r_InConnection)
        End Sub

        Private Sub Initialize(ByRef r_InConnection As N3Dv1.N3DNode.N3DConnection.BaseConnection(Of T))
            Try
                ' The connection is placed under the "map" prefix and the "N3Dv1.N3DMap.Maps"
                ' namespace before it is stored.
                r_InConnection.ParentNameSpace = New N3DXML.N3DNameSpace("map", "N3Dv1.N3DMap.Maps")
                ' Assigning both WithEvents fields hooks onLinked through the untyped field and
                ' onValueChanged through the typed one.
                m_InConnection = r_InConnection
                m_InConnectionT = r_InConnection
                ' The entry under "Connection" is removed, and the new connection is added under
                ' the same key; this is how Clear swaps in a fresh input.
                m_colInConnection.Remove("Connection")
                m_colInConnection.Add(m_InConnection, "Connection", False)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region " Public "
        ''' <summary>
        ''' Pulisce la mappa
        ''' </summary>
        Public Overridable Overloads Sub Clear(ByRef r_InConnection As N3Dv1.N3DNode.N3DConnection.BaseConnection(Of T))
            Try
                ' BaseMap.Clear resets the node and its defaults but keeps the old input, so the
                ' new r_InConnection is installed afterwards.
                MyBase.Clear()
                Initialize(r_InConnection)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#Region " Properties "

        <ComponentModel.Browsable(False)> _
        Public Shadows ReadOnly Property InConnection() As N3Dv1.N3DNode.N3DConnection.BaseConnection(Of T)
            Get
                Return m_InConnectionT
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property LastConnectionValue() As T
            Get
                Return m_LastConnectionValue
            End Get
        End Property

        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property LastValue() As T
            Get
                Return m_LastValue
            End Get
        End Property

        ''' <summary>
        ''' While nothing is linked, this is the input's own Value. Once a link exists, reads return
        ''' the connection's OldValue, and writes are silently dropped.
        ''' </summary>
        Public Property NodeValue() As T
            Get
                If m_InConnectionT.LinkedConnection Is Nothing Then
                    Return m_InConnectionT.Value
                Else
                    Return m_InConnectionT.OldValue
                End If
            End Get
            Set(ByVal Value As T)
                If m_InConnectionT.LinkedConnection Is Nothing Then m_InConnectionT.Value = Value
            End Set
        End Property

#End Region

        Public Function Get_Value(ByVal r_RenderSession As RenderSession) As T
            Dim v_Cnt As Integer

            ' P, N and V are multiplied by m_Flip only when a flip is set; with Flip3D.False they
            ' are passed on unchanged.
            If Not (m_Flip = Flip3D.False) Then
                r_RenderSession.P *= m_Flip
                r_RenderSession.N *= m_Flip
                r_RenderSession.V *= m_Flip
            End If

            ' Every RenderSession input collected upstream receives this session before the input
            ' is read, so the upstream value read next is computed against it; reading first would
            ' query upstream nodes before they had the session.
            For v_Cnt = 0 To m_arRenderSessionConnections.Length - 1
                m_arRenderSessionConnections(v_Cnt).SetValue(r_RenderSession)
            Next

            ' The raw value is stored before ApplyMapAttributes runs, because subclasses compute
            ' from m_LastConnectionValue rather than from an argument. For a Color map with
            ' intensity 0.5 and input ColorF.One, the result is ColorF.One * 0.5.
            m_LastConnectionValue = m_InConnectionT.GetValue
            m_LastValue = ApplyMapAttributes(m_Intensity)
            Return m_LastValue
        End Function

        ''' <summary>
        ''' Forwards value changes of the typed input as onMapValueChanged, which this class cannot
        ''' raise directly.
        ''' </summary>
        Private Sub m_InConnection_onValueChanged() Handles m_InConnectionT.onValueChanged
            FireMapValueChanged()
        End Sub

        ''' <summary>
        ''' Computes the output from m_LastConnectionValue and the intensity; Color and Bump
        ''' multiply the two.
        ''' </summary>
        Public MustOverride Function ApplyMapAttributes(ByVal v_Intensity As Single) As T

#End Region

    End Class

#Region " Converters "
    ''' <summary>
    ''' Grid summary of a map: the intensity, then the linked source node's name in parentheses, or
    ''' "(none)". Intensity 1 linked to a node named Marble shows "1 (Marble)". The number uses the
    ''' current culture, not g_EngCultureInfo.
    ''' </summary>
    Friend Class MapConverter
        Inherits System.ComponentModel.ExpandableObjectConverter

        Public Overloads Overrides Function ConvertTo( _
                ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                ByVal culture As System.Globalization.CultureInfo, _
                ByVal value As Object, _
                ByVal destinationType As System.Type) As Object

            If destinationType Is GetType(System.String) AndAlso TypeOf (value) Is BaseMap Then
                Dim v_Map As BaseMap = CType(value, BaseMap)
                If Not v_Map.InConnectionLinked Is Nothing Then
                    Return v_Map.Intensity.ToString & " (" & v_Map.InConnectionLinked.Node.Name & ")"
                Else
                    Return v_Map.Intensity.ToString & " (none)"
                End If
            Else
                Return MyBase.ConvertTo(context, culture, value, destinationType)
            End If
        End Function

        Public Overloads Overrides Function CanConvertTo( _
                   ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                  ByVal destinationType As System.Type) As Boolean
            ' The target types of the base converter are reported as convertible; types other than
            ' String go to it.
            Return MyBase.CanConvertTo(context, destinationType)
        End Function
    End Class
#End Region

End Namespace
