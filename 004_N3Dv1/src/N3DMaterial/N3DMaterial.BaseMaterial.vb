' Defines the abstract base for materials: a node that tracks the instances using it, owns a map
' collection seeded with a color map and an opacity map, and publishes itself through a "Material"
' output connection. Derived materials supply the shading through the four MustOverride methods,
' while this class handles XML writing and reading, with three schema versions. MaterialConverter
' and MaterialEditor let a property grid show a material by name and pick one in a modal dialog,
' adding the pick to the scene. Materials is the keyed scene collection; it brackets add and
' remove in undo actions whose snapshots are the material saved as UTF-8 XML text.
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DUndo
Imports N3Dv1.N3DNode.N3DConnection
Imports N3Dv1.N3DMap
Imports N3Dv1.N3DXML
Imports System.Drawing.Design
Imports System.ComponentModel

Namespace N3DMaterial

    ''' <summary>
    ''' The Editor and TypeConverter attributes make property grids use MaterialEditor and
    ''' MaterialConverter for any property typed as BaseMaterial.
    ''' </summary>
    <Editor(GetType(MaterialEditor), GetType(Drawing.Design.UITypeEditor)), _
    TypeConverter(GetType(MaterialConverter)), _
    N3DXML.FileSchema("N3Dv1.N3DXML.Material")> _
    Public MustInherit Class BaseMaterial
        Inherits N3DNode.BaseNode

#Region " Parameters "

        ''' <summary>
        ''' Instances that reference this material, each kept at most once by AddInstance;
        ''' Materials.Remove walks this list to detach them before the material is disposed.
        ''' </summary>
        Protected m_Instances As List(Of N3DInstance.BaseInstance)
        ''' <summary>
        ''' Every map of the material; Initialize creates or clears it, GetClasses, GetNodes and
        ''' WriteXml_NextSibling iterate it, and Dispose disposes it and sets it to Nothing.
        ''' </summary>
        Protected m_colMap As N3DMap.Maps
        ''' <summary>
        ''' Typed shortcuts to two entries of m_colMap; they must be reassigned whenever m_colMap is
        ''' cleared, which Initialize does.
        ''' </summary>
        Protected m_ColorMap As N3DMap.Color
        Protected m_OpacityMap As N3DMap.Opacity
#End Region

        ''' <summary>
        ''' Shading hooks for derived materials: the transparent scanline variant also receives a
        ''' depth and the background color, the RT variant returns an RTColor, and Get_SurfaceLights
        ''' returns two colors through its ByRef DColor and SColor arguments.
        ''' </summary>
        Public MustOverride Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light) As N3DColor.ColorF
        Public MustOverride Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As N3DColor.ColorF, ByRef arLights() As N3DInstance.Light) As N3DColor.ColorF
        Public MustOverride Function Get_SurfaceRT(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light) As N3DColor.RTColor
        Public MustOverride Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As N3DInstance.Light, ByRef DColor As N3DColor.ColorF, ByRef SColor As N3DColor.ColorF)

        Public Sub New()
            ' Runs the module-level initialization before this node builds its own connection and
            ' maps.
            modNow3D.Initialize()
            Initialize()
        End Sub

        ''' <summary>
        ''' Also called by Clear, so it must work on a node that already has a connection, instances
        ''' and maps: it replaces or empties them rather than assuming they are absent.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_Name = "Material"
                ' Removing any existing "Material" connection first keeps a repeated call from
                ' Clear from adding the key twice.
                m_colOutConnection.Remove("Material")
                Dim con As New N3DNode.N3DConnection.BaseMaterial(Me)
                ' The output connection carries this material itself as its value, so whatever is
                ' linked to it receives the material.
                con.SetValue(Me)
                Me.m_colOutConnection.Add(con, "Material", False)
                ' On a rerun the existing list is emptied in place instead of being replaced.
                If IsNothing(m_Instances) = False Then
                    m_Instances.RemoveRange(0, m_Instances.Count)
                Else
                    m_Instances = New List(Of N3DInstance.BaseInstance)
                End If
                If m_colMap Is Nothing Then
                    m_colMap = New N3DMap.Maps
                Else
                    m_colMap.Clear()
                End If
                ' Both default maps are registered in the "mat" namespace under the keys "Color"
                ' and "Opacity"; the object Add returns is cast back so the typed fields point at
                ' the stored entries.
                m_ColorMap = CType(m_colMap.Add(New N3DMap.Color, New N3DNameSpace("mat", "N3Dv1.N3DMaterial.BaseMaterial"), "Color"), N3DMap.Color)
                m_OpacityMap = CType(m_colMap.Add(New N3DMap.Opacity, New N3DNameSpace("mat", "N3Dv1.N3DMaterial.BaseMaterial"), "Opacity"), N3DMap.Opacity)
                ' Full intensity makes a new material opaque, because Trasparent is True only for
                ' an intensity below 1.
                m_OpacityMap.Intensity = 1.0!

            Catch ex As Exception
                ' Any failure is rethrown wrapped in N3DException.Exception.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The base is cleared first, then Initialize restores the "Material" connection, an empty
        ''' instance list, and only the Color and Opacity maps, with opacity back at 1.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Call Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only the first call does any work, and the lists and maps are released only when
        ''' disposing is True. After this, Maps returns Nothing, and the instances themselves are
        ''' not told that the material is gone.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If m_Disposed = False Then
                If disposing = True Then
                    ' Dispose your class here
                    m_Instances.RemoveRange(0, m_Instances.Count)
                    If Not m_colMap Is Nothing Then
                        m_colMap.Dispose()
                        m_colMap = Nothing
                    End If
                End If
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

#Region "Properties"
        <Browsable(False)> _
        Public ReadOnly Property Maps() As N3DMap.Maps
            Get
                Return m_colMap
            End Get
        End Property

        Public Overridable ReadOnly Property ColorMap() As N3DMap.Color
            Get
                Return m_ColorMap
            End Get
        End Property
        Public Overridable ReadOnly Property OpacityMap() As N3DMap.Opacity
            Get
                Return m_OpacityMap
            End Get
        End Property

        ''' <summary>
        ''' Return <b>True</b> if Me is a trasparent Material.
        ''' </summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public ReadOnly Property Trasparent() As Boolean
            Get
                ' AndAlso stops before Intensity is read when there is no opacity map. Example:
                ' intensity 0.5 gives True, 1.0 gives False, and a missing map gives False.
                Return Not (m_OpacityMap Is Nothing) AndAlso (m_OpacityMap.Intensity < 1.0!)
            End Get
        End Property

        ''' <summary>
        ''' Return all instances referenced by Me.
        ''' </summary>
        ''' <remarks></remarks>
        <Browsable(False)> _
        Public ReadOnly Property Instances() As List(Of N3DInstance.BaseInstance)
            Get
                ' Returns the list itself, so a caller that changes it changes this material's
                ' tracking directly.
                Return m_Instances
            End Get
        End Property

#End Region

#Region "Add and Remove References"
        ''' <summary>
        ''' Add an Instance to m_Instances.
        ''' </summary>
        ''' <param name="v_Instance"></param>
        ''' <remarks></remarks>
        Friend Sub AddInstance(ByVal v_Instance As N3DInstance.BaseInstance)
            ' The Contains check is a linear search; it keeps a repeated call from listing the
            ' same instance twice.
            If m_Instances.Contains(v_Instance) = False Then
                Me.m_Instances.Add(v_Instance)
            End If
        End Sub

        ''' <summary>
        ''' Remove an Instance from m_Instances.
        ''' </summary>
        ''' <param name="v_Instance"></param>
        ''' <remarks></remarks>
        Friend Sub RemoveInstance(ByVal v_Instance As N3DInstance.BaseInstance)
            If m_Instances.Contains(v_Instance) = True Then
                Me.m_Instances.Remove(v_Instance)
            End If
        End Sub

#End Region

#Region "XML Schema Version"
        ''' <summary>
        ''' Identifies files of this node by the Material schema version 1.0, with the general
        ''' N3DXML schema nested inside it, and tags them with the BaseMaterial class name.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As N3DFileType
            Dim Sch As New N3DSchemaType("N3Dv1.N3DXML.Material", "Schemas/N3Dv1.N3DXML.Material.xsd", Nothing, 1.0!, "")
            Sch.InnerSchemas = New List(Of N3DSchemaType)
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0!, ""))
            Return New N3DFileType(Sch, "N3Dv1.N3DMaterial.BaseMaterial")
        End Function
        ''' <summary>
        ''' Appends three BaseMaterial schema versions, newest first: 2.0 adds the
        ''' Connection.Material and Connections inner schemas, 1.1 drops them but keeps Maps 2.0,
        ''' and 1.0 uses Maps 1.0; all three use the prefix "mat".
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DSchemaType))
            Dim Sch As New N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2.0!, "mat")

            Sch.InnerSchemas = New List(Of N3DSchemaType)
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0!, ""))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, "bn"))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0!, ""))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(Sch)

            ' The variable is rebound to a new object after the previous one was added, so each
            ' earlier entry in Schemas stays as built.
            Sch = New N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", Nothing, 1.1!, "mat")

            Sch.InnerSchemas = New List(Of N3DSchemaType)
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, "bn"))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0!, ""))
            Schemas.Add(Sch)

            Sch = New N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", Nothing, 1.0!, "mat")

            Sch.InnerSchemas = New List(Of N3DSchemaType)
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0!, ""))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0!, "bn"))
            Sch.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0!, ""))
            Schemas.Add(Sch)
        End Sub
        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
            ' Se contiene gia la classe corrente 
            ' (É un riferimento circolare, a una classe gia memorizzata)
            ' esco
            If v_colClass.Contains(CStr(Me.GetHashCode)) = True Then Exit Sub

            ' After the base has collected its classes, each map adds the classes it references,
            ' so map classes are saved along with the material.
            MyBase.GetClasses(v_colClass)

            ' Cerco riferimenti nelle mappe
            Dim Map As N3DMap.BaseMap
            For Each Map In m_colMap
                Map.GetClasses(v_colClass)
            Next

        End Sub


#End Region

#Region "Write Xml"

        Protected Overrides Sub SetWriterMainTag( _
                ByVal v_MainElementTag As String, _
                ByVal v_MainElementPrefix As String, _
                ByVal v_MainElementNS As String, _
                ByVal v_XSITypeValue As String, _
                ByVal v_XSITypePrefix As String, _
                ByVal v_MainElementWriteClass As Boolean)
            ' An explicit namespace from a derived class is passed through unchanged. With an
            ' empty one, the element is written as "n3dnode" in the BaseNode namespace with prefix
            ' "bn", typed "mt:n3dmaterial", with its class written.
            If v_MainElementNS <> "" Then
                MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
            Else
                MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "mt:n3dmaterial", "mt", True)
            End If
        End Sub
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXMLAttributes)
            MyBase.WriteAttributes(Attributes)
            ' The material name is written as a "name" attribute after whatever the base writes.
            Attributes.Add(New N3DXMLAttribute("name", m_Name))
        End Sub

        Protected Overrides Sub SetWriterConnectionsTag(ByVal v_ConnectionsTag As ConnectionsTagType)
            ' A tag with a prefix is stored straight into m_ConnectionsTag without calling the
            ' base. An empty prefix is replaced by the "mat" tag in the BaseMaterial namespace,
            ' which then goes through the base.
            If v_ConnectionsTag.Prefix <> "" Then
                m_ConnectionsTag = v_ConnectionsTag
            Else
                Dim Connectionstag As New ConnectionsTagType("mat", "N3Dv1.N3DMaterial.BaseMaterial")
                MyBase.SetWriterConnectionsTag(Connectionstag)
            End If
        End Sub

        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXml_NextSibling(writer)

            ' Write Maps
            writer.WriteStartElement("maps", "N3Dv1.N3DMaterial.BaseMaterial")
            writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "mt:maps")
            Me.m_colMap.WriteXml(writer)
            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Make a list of all nodes contained by Me.
        '''  This method is called when you save the scene and make the schema of each node.
        ''' </summary>
        ''' <param name="NodeList"></param>
        ''' <param name="bJumpItSelf">
        ''' Set this parameter to True if you derive a node to make a inherents schema.
        ''' </param>
        ''' <remarks></remarks>
        Friend Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
            ' The bJumpItSelf argument is ignored: the base always receives False, so the material
            ' lists itself, while each map is visited with True.
            MyBase.GetNodes(NodeList, False)
            Dim map As N3DMap.BaseMap
            For Each map In m_colMap
                map.GetNodes(NodeList, True)
            Next
        End Sub

#End Region

#Region "Read Xml"
        Public Shadows Function Load(ByVal v_FileName As String) As BaseMaterial

            ' Loads through the base with True and casts the result. A file that holds a node of
            ' another type makes CType throw, and a Nothing result stays Nothing.
            Return CType(MyBase.Load(v_FileName, True), BaseMaterial)
        End Function

        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            MyBase.SetReaderMainTag(v_MainElementTag)
        End Sub
        ''' <summary>
        ''' The base handles its own siblings first. A "maps" element is handed to m_colMap as a
        ''' ReadSubtree reader, so map parsing cannot move past the end of that element; other names
        ''' are left alone here.
        ''' </summary>
        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As Xml.XmlReader)
            MyBase.ReadXml_NextSibling(LocalName, reader)
            ' LOADING MAPS
            Select Case LocalName
                Case "maps"
                    Me.m_colMap.ReadXml(reader.ReadSubtree())
            End Select
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Shows a material in a property grid as its Name.
    ''' </summary>
    Friend Class MaterialConverter
        Inherits TypeConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If destinationType Is GetType(System.String) Then
                If TypeOf (value) Is BaseMaterial Then
                    Dim objMat As BaseMaterial = CType(value, BaseMaterial)
                    If Not (objMat Is Nothing) Then
                        Return objMat.Name
                    Else
                        Return "(none)"
                    End If
                Else
                    ' Any value that is not a material, Nothing included, is shown as "(none)".
                    Return "(none)"
                End If
            End If
            ' Destination types other than String fall through to the standard conversion.
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
        ''' <summary>
        ''' Claims the destination types of the base converter, to which ConvertTo leaves anything
        ''' other than String.
        ''' </summary>
        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                ByVal destinationType As System.Type) As Boolean
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

    End Class
    ''' <summary>
    ''' Lets a property grid pick a material for an instance from a modal dialog.
    ''' </summary>
    Public Class MaterialEditor
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' With no editor service available, nothing is shown and the original value is
            ' returned.
            Dim dlg As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

            If Not (dlg Is Nothing) Then
                Dim objScene As Scene = Nothing

                ' Trova l'element collegato
                Dim ElementParent As N3DElement.BaseElements = CType(context.Instance, N3DInstance.BaseInstance).Parent
                ' Ottiene il Parent

                If Not (ElementParent Is Nothing) AndAlso Not (ElementParent.Parent Is Nothing) Then
                    objScene = ElementParent.Parent
                End If
                Dim colMaterials As Materials
                ' Without a scene the dialog still opens, over a new empty collection, and the
                ' chosen material is returned without being added anywhere.
                If objScene Is Nothing Then
                    colMaterials = New Materials
                Else
                    colMaterials = objScene.Materials
                End If
                ' The dialog is given the title "Material", Surface for both of its type
                ' arguments, and the collection to list.
                Dim ElementDlg As New N3DElementDialog("Material", GetType(Surface), GetType(Surface), colMaterials, False)
                ElementDlg.ShowDialog()

                ' A dialog closed without a choice leaves ReturnElement as Nothing, so the
                ' original value is returned below.
                Dim objmat As N3DMaterial.BaseMaterial = CType(ElementDlg.ReturnElement, N3DMaterial.BaseMaterial)
                If Not objmat Is Nothing Then
                    If Not objScene Is Nothing Then
                        Dim bTrovato As Boolean = False
                        ' Linear scan using the = comparison; a material not yet in the scene is
                        ' added under a generated key before it is returned.
                        For Each LMat As N3DMaterial.BaseMaterial In objScene.Materials
                            If LMat = objmat Then
                                bTrovato = True
                                Exit For
                            End If
                        Next
                        If bTrovato = False Then
                            objScene.Materials.Add(objmat)
                        End If
                    End If
                    Return objmat
                End If
            End If
            Return value
        End Function
    End Class

    ''' <summary>
    ''' The scene's keyed material collection; each add and removal is bracketed by undo actions
    ''' that PushUndo records and PopUndo reverses.
    ''' </summary>
    Public NotInheritable Class Materials
        Inherits N3DElement.BaseElements

        ''' <summary>
        ''' add records a material creation; remove brackets a whole removal, including the
        ''' detaching of instances; removeMat brackets only taking the material out of the
        ''' collection.
        ''' </summary>
        Public Enum UndoAction As Integer
            add = 1
            remove = 2
            removeMat = 3
        End Enum

#Region " Constructor and initialize "
        Public Sub New()
            MyBase.New()
            modNow3D.Initialize()
            Call Initialize()
        End Sub
        ''' <summary>
        ''' Same as the parameterless constructor, except that the owning scene is stored first.
        ''' </summary>
        Public Sub New(ByVal v_Parent As Scene)
            MyBase.New()
            m_Parent = v_Parent
            modNow3D.Initialize()
            Call Initialize()
        End Sub
        ''' <summary>
        ''' Holds no state of its own; the constructors and Clear call it.
        ''' </summary>
        Private Sub Initialize()
            Try
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region " Dispose "
        Public Overloads Sub Clear()
            Try
                MyBase.Clear()
                Call Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Each material is disposed before the collection is dropped, and the parent link is
        ''' cleared even when disposing is False.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing = True Then
                    If Not m_colElement Is Nothing Then
                        Dim objMaterial As BaseMaterial
                        For Each objMaterial In m_colElement
                            objMaterial.Dispose()
                        Next
                        m_colElement = Nothing
                    End If
                End If
                m_Parent = Nothing
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub
#End Region

#Region " Properties "
        ''' <summary>
        ''' Returns a material based on its string key. 
        ''' </summary>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal strKey As String) As BaseMaterial
            Get
                ' An unknown key gives Nothing instead of an exception.
                If Me.m_colElement.Contains(strKey) = True Then
                    Return CType(Me.m_colElement(strKey), N3DMaterial.BaseMaterial)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns a material based on its integer index. 
        ''' </summary>
        ''' <remarks></remarks>
        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As BaseMaterial
            Get
                ' An index below 1 gives Nothing instead of throwing.
                If iIndex >= 1 And iIndex <= Me.m_colElement.Count Then
                    ' The underlying collection is 1-based: with three materials, indexes 1 to 3
                    ' are valid, and 0 or 4 give Nothing.
                    Return CType(Me.m_colElement(iIndex), N3DMaterial.BaseMaterial)
                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region

#Region " Public Method "
        ''' <summary>
        ''' Example: a key of "  " becomes "Material" before Enumerate runs. Because sKey is ByRef,
        ''' the caller's variable receives the final key, and the stored material gets this
        ''' collection as its Parent.
        ''' </summary>
        Public Shadows Function Add(ByRef objMaterial As BaseMaterial, Optional ByRef sKey As String = "") As BaseMaterial
            Try
                sKey = Trim(sKey)
                If sKey = "" Then
                    sKey = "Material"
                End If

                sKey = Me.Enumerate(sKey)
                ' The undo action starts before the material is stored, so PushUndo finds the key
                ' absent and records an empty Value; PopUndo treats that as "remove it again".
                Dim UndoStart As Integer = PushActionStart(UndoAction.add, sKey)
                Add = CType(MyBase.Add(CType(objMaterial, N3DElement.BaseElement), sKey), N3DMaterial.BaseMaterial)
                Add.Parent = Me
                PushActionEnd(UndoStart)
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Function

        ''' <summary>
        ''' Remove the Material from the scene
        ''' </summary>
        ''' <param name="Key"></param>
        ''' <remarks></remarks>
        Public Overloads Overrides Sub Remove(ByRef Key As String)
            ' The key must exist, because the lookup below runs after the outer undo action has
            ' already started.
            Dim UndoStart As Integer = PushActionStart(UndoAction.remove, Key)
            Dim objMat As BaseMaterial = CType(m_colElement(Key), N3DMaterial.BaseMaterial)
            ' Runs from last to first, so the index stays in range even if the list shrinks as
            ' each instance's Material is set to Nothing.
            For Iterator As Integer = objMat.Instances.Count To 1 Step -1
                objMat.Instances(Iterator - 1).Material = Nothing
            Next

            ' The inner action starts while the material is still stored, so PushUndo saves it as
            ' XML that PopUndo can rebuild; the material is disposed only after it has been
            ' removed.
            Dim UndoStart2 As Integer = PushActionStart(UndoAction.removeMat, Key)
            MyBase.Remove(Key)
            PushActionEnd(UndoStart2)

            objMat.Dispose()

            PushActionEnd(UndoStart)
        End Sub

#End Region

#Region " Friend Method "
        ''' <summary>
        ''' An add with a non-empty Value means a material already existed under the key when the
        ''' action was recorded, so the current one is removed and the snapshot is reloaded under
        ''' the same key. An empty Value means the add created it, so undoing it removes it.
        ''' </summary>
        Friend Overrides Sub PopUndo(ByRef r_UndoValue As N3DUndo.UndoValue)
            Select Case Convert.ToInt32(r_UndoValue.ActionEnum)
                Case UndoAction.add
                    If r_UndoValue.Value <> "" Then
                        If m_colElement.Contains(r_UndoValue.Key) = True Then
                            Call Remove(r_UndoValue.Key)
                        End If

                        ' Reverses PushUndo: the UTF-8 bytes of the saved XML are loaded through a
                        ' new Surface and added back under the original key.
                        Dim objData As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(CType(r_UndoValue.Value, System.String)))
                        Dim objSurface As New Surface
                        Call Add(CType(CType(objSurface, N3DElement.BaseElement).Load(objData, True), N3DMaterial.BaseMaterial), r_UndoValue.Key)
                        objData.Close()
                        ' The undo entry for the key is repointed at the newly added object, so
                        ' later steps act on the live material rather than on the disposed one.
                        CType(r_UndoValue.UndoInstances(r_UndoValue.Key), N3DUndo.UndoInstance).Instance = CType(m_colElement(r_UndoValue.Key), N3DUndo.Undo)
                    Else
                        If m_colElement.Contains(r_UndoValue.Key) = True Then
                            Call Remove(r_UndoValue.Key)
                        End If
                        CType(r_UndoValue.UndoInstances(r_UndoValue.Key), N3DUndo.UndoInstance).Instance = Nothing
                    End If

                ' Nothing is restored at this level; the material comes back through the removeMat
                ' step nested inside it.
                Case UndoAction.remove
                Case UndoAction.removeMat
                    ' A material that is present is removed again; one that is absent is rebuilt
                    ' from its snapshot when one was recorded, and otherwise its undo entry is
                    ' cleared.
                    If m_colElement.Contains(r_UndoValue.Key) = True Then
                        Me.Remove(r_UndoValue.Key)
                        CType(r_UndoValue.UndoInstances(r_UndoValue.Key), N3DUndo.UndoInstance).Instance = Nothing
                    ElseIf Not (r_UndoValue.Value Is Nothing) Then
                        Dim objData As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(CType(r_UndoValue.Value, System.String)))
                        Dim objSurface As New Surface
                        Call Add(CType(CType(objSurface, N3DElement.BaseElement).Load(objData, True), N3DMaterial.BaseMaterial), r_UndoValue.Key)
                        objData.Close()
                        CType(r_UndoValue.UndoInstances(r_UndoValue.Key), N3DUndo.UndoInstance).Instance = CType(m_colElement(r_UndoValue.Key), N3DUndo.Undo)
                    Else
                        CType(r_UndoValue.UndoInstances(r_UndoValue.Key), N3DUndo.UndoInstance).Instance = Nothing
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Builds the undo record before the change. For add and removeMat it saves any material
        ''' already under the key as XML text with an UndoInstance pointing to it, or stores an
        ''' empty UndoInstance when the key is absent.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As N3DUndo.UndoValue
            Dim ReturnValue As New N3DUndo.UndoValue(GetType(UndoAction), v_UndoAction)
            ReturnValue.Key = v_Key
            Select Case Convert.ToInt32(v_UndoAction)
                Case UndoAction.add
                    ReturnValue.Description = "Build Material"
                    If Me.m_colElement.Contains(v_Key) = False Then
                        ' An empty string marks "no material existed", which PopUndo tests to
                        ' choose removal over reloading.
                        ReturnValue.Value = ""
                        ReturnValue.UndoInstances.Add(New N3DUndo.UndoInstance(), v_Key)

                    Else
                        Dim objSurface As BaseMaterial = CType(m_colElement(v_Key), N3DMaterial.BaseMaterial)

                        Dim objData As New System.IO.MemoryStream
                        ' Save writes the whole material into the stream, and ToArray returns all
                        ' of its bytes whatever the stream position is.
                        objSurface.Save(objData)
                        objData.Flush()
                        ReturnValue.Value = System.Text.Encoding.UTF8.GetString(objData.ToArray)
                        objData.Close()

                        ReturnValue.UndoInstances.Add(New N3DUndo.UndoInstance(CType(objSurface, N3DUndo.Undo)), v_Key)
                    End If
                Case UndoAction.remove
                    ReturnValue.Description = "Delete Material"
                Case UndoAction.removeMat
                    ReturnValue.Description = "Delete Material"
                    ' When the key is absent, Value is not assigned here, and PopUndo checks it
                    ' with Is Nothing before trying to reload.
                    If Me.m_colElement.Contains(v_Key) = False Then
                        ReturnValue.UndoInstances.Add(New N3DUndo.UndoInstance(), v_Key)
                    Else
                        Dim objSurface As BaseMaterial = CType(m_colElement(v_Key), N3DMaterial.BaseMaterial)
                        Dim objData As New System.IO.MemoryStream
                        objSurface.Save(objData)
                        objData.Flush()
                        ReturnValue.Value = System.Text.Encoding.UTF8.GetString(objData.ToArray)
                        objData.Close()
                        ReturnValue.UndoInstances.Add(New N3DUndo.UndoInstance(CType(objSurface, N3DUndo.Undo)), v_Key)
                    End If

            End Select
            PushUndo = ReturnValue
        End Function

#End Region

    End Class
End Namespace
