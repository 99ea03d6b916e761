' Root container of the engine. It owns the instance collections, materials, constraints, maps,
' the environment map with its backdrop sphere, and the XML reading and writing of all of these.
' Every instance lives in m_colMainInstance, and the object, light, camera and editor collections
' are obtained from it by type. Initialize first raises BeforeInitialize, which the raytracing
' part handles to reset its parameters. It then creates or clears every collection and adds a
' default camera and the environment editor; Clear runs it again. Placement and render members
' inherited from BaseInstance throw NotSupportedException on a Scene.
Imports N3DXML
Imports System.Xml
Imports System.ComponentModel

<N3DXML.FileSchema("N3Dv1.N3DXML.Scene")> _
Partial Public NotInheritable Class Scene
    Inherits N3DInstance.BaseInstance

    '******************************************************
    'Events
    '******************************************************
    Public Event onSelection(ByVal Item As N3DInstance.BaseInstance)
    ''' <summary>
    ''' Raised at the very start of Initialize, before any collection is created or cleared.
    ''' </summary>
    Public Event BeforeInitialize()
    Public Event InstanceAdding(ByVal Item As N3DInstance.BaseInstance)
    ''' <summary>
    ''' Raised with the removed material, or with Nothing when the whole material collection is
    ''' disposed.
    ''' </summary>
    Public Event onRemoveMaterial(ByVal Item As N3DMaterial.BaseMaterial)


    'Collection of Object instances
    Private WithEvents m_colObject As N3DInstance.BaseInstances
    'Collection of camereas istances
    Private WithEvents m_colCamera As N3DInstance.BaseInstances
    'Collection of light istances
    Private WithEvents m_colLight As N3DInstance.BaseInstances
    'Collection of editors
    Private WithEvents m_colEditor As N3DInstance.BaseInstances
    'Collection of all instances
    Private WithEvents m_colMainInstance As N3DInstance.Instances
    'Collection of all materials
    Private WithEvents m_colMaterial As N3DMaterial.Materials
    'Collection of sceneconstraints
    Private WithEvents m_colConstraint As N3DConstraint.Instances.Constraints

    '2.0
    'Activate shadow
    Private m_Shadow As Boolean

    '2.0
    'Collection of all maps
    Protected m_colMap As N3DMap.Maps

    '2.1
    Private WithEvents m_EnvironmentMap As N3DMap.Color

    '1.1
    Private m_EnvironmentObject As EnvEditor
    ''' <summary>
    ''' Detail level of the environment sphere, 4 by default. The EnvSLDetails setter forwards it to
    ''' the environment editor.
    ''' </summary>
    Private m_EnvSLDetails As Integer


    'Initialize object collection
    Public Sub New()
        ' Base construction comes first, then the shared module setup, then the scene's own
        ' collections.
        MyBase.New()
        modNow3D.Initialize()
        'Object instances collection
        Initialize()
    End Sub

    Private Sub Initialize()
        Try

            ' Raised first, so handlers such as BeforeInitializeRT set their defaults before the
            ' collections are built or emptied.
            RaiseEvent BeforeInitialize()
            'pulisco i nodi di connessione per non mantenere i riferimenti
            'al nuovo oggetto metodo utile soprattutto nell API quando si crea una nuova scena
            'e devo svuotare tutto
            m_colInConnection.Remove("Father")
            m_colInConnection.Remove("Shape")
            m_colInConnection.Remove("Material")


            ' Each collection is created on the first run and only cleared on later runs, so
            ' WithEvents handlers stay attached to the same collection objects after Clear.
            If m_colMainInstance Is Nothing Then
                m_colMainInstance = New N3DInstance.Instances(Me)
            Else
                m_colMainInstance.Clear()
            End If

            If m_colObject Is Nothing Then
                ' The object, light, camera and editor collections are fetched from the main
                ' collection by instance type.
                m_colObject = m_colMainInstance.GetCollectionByType(GetType(N3DInstance.Object))
            Else
                m_colObject.Clear()
            End If

            If m_colLight Is Nothing Then
                m_colLight = m_colMainInstance.GetCollectionByType(GetType(N3DInstance.BaseLight))
            Else
                m_colLight.Clear()
            End If

            If m_colCamera Is Nothing Then
                m_colCamera = m_colMainInstance.GetCollectionByType(GetType(N3DInstance.BaseCamera))
            Else
                m_colCamera.Clear()
            End If

            ' After every initialisation, the camera collection holds exactly one camera, keyed
            ' Camera.
            m_colCamera.Add(New N3DInstance.Camera(), "Camera")

            If m_colEditor Is Nothing Then
                m_colEditor = m_colMainInstance.GetCollectionByType(GetType(N3DEditing.N3DEditor))
            Else
                m_colEditor.Clear()
            End If

            'Material collection
            If m_colMaterial Is Nothing Then
                m_colMaterial = New N3DMaterial.Materials()
            Else
                m_colMaterial.Clear()
            End If

            'Constraints collection
            If m_colConstraint Is Nothing Then
                m_colConstraint = New N3DConstraint.Instances.Constraints(Me)
            Else
                m_colConstraint.Clear()
            End If

            If m_colMap Is Nothing Then
                m_colMap = New N3DMap.Maps()
            Else
                m_colMap.Clear()
            End If

            ' The environment map is registered in the map collection under the scn namespace.
            ' RayTrace uses it for rays that miss whenever its input is linked.
            m_EnvironmentMap = m_colMap.Add(New N3DMap.Color(), New N3DXML.N3DNameSpace("scn", "N3Dv1.Scene"), "Environment")

            m_Shadow = False

            m_EnvSLDetails = 4

            If m_EnvironmentObject IsNot Nothing Then
                m_EnvironmentObject.Dispose()
            End If

            ' The previous environment editor is disposed and a new one is added to Editors. It
            ' stays hidden until the environment map's input is linked.
            m_EnvironmentObject = New EnvEditor

            Editors.Add(m_EnvironmentObject, "EnvironmentObject")

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the scene to an empty state: the base Clear runs, then a full reinitialisation, which
    ''' also resets the raytracing parameters.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes and releases each collection once, with m_Disposed blocking repeat work. The base
    ''' Dispose still runs on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        'Bugfix 4=> add Dispose
        If Not m_Disposed Then
            If disposing Then
                If m_colMainInstance IsNot Nothing Then
                    m_colMainInstance.Dispose()
                    m_colMainInstance = Nothing
                End If
                If m_colObject IsNot Nothing Then
                    m_colObject.Dispose()
                    m_colObject = Nothing
                End If
                If m_colLight IsNot Nothing Then
                    m_colLight.Dispose()
                    m_colLight = Nothing
                End If
                If m_colCamera IsNot Nothing Then
                    m_colCamera.Dispose()
                    m_colCamera = Nothing
                End If
                If m_colEditor IsNot Nothing Then
                    m_colEditor.Dispose()
                    m_colEditor = Nothing
                End If

                If m_colMaterial IsNot Nothing Then
                    m_colMaterial.Dispose()
                    m_colMaterial = Nothing
                    ' Listeners receive Nothing as the removed material once the whole collection
                    ' has been disposed.
                    RaiseEvent onRemoveMaterial(Nothing)
                End If

                If m_colConstraint IsNot Nothing Then
                    m_colConstraint.Dispose()
                    m_colConstraint = Nothing
                End If

                If m_colMap IsNot Nothing Then
                    m_colMap.Dispose()
                    m_colMap = Nothing
                End If

            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    'Objects collection
    Public ReadOnly Property Objects() As N3DInstance.BaseInstances
        Get
            Return m_colObject
        End Get
    End Property

    'Cameras collection
    Public ReadOnly Property Cameras() As N3DInstance.BaseInstances
        Get
            Return m_colCamera
        End Get
    End Property

    'Lights collection
    Public ReadOnly Property Lights() As N3DInstance.BaseInstances
        Get
            Return m_colLight
        End Get
    End Property

    'Materials collection
    Public ReadOnly Property Materials() As N3DMaterial.Materials
        Get
            Return m_colMaterial
        End Get
    End Property

    ''' <summary>
    ''' Holds the environment editor added by Initialize.
    ''' </summary>
    Public ReadOnly Property Editors() As N3DInstance.BaseInstances
        Get
            Return m_colEditor
        End Get
    End Property

    'Constraints collection
    Public ReadOnly Property Constraints() As N3DConstraint.Instances.Constraints
        Get
            Return m_colConstraint
        End Get
    End Property

    '2.0
    'Activate shadow
    Public Property Shadow() As Boolean
        Get
            Return m_Shadow
        End Get
        Set(ByVal Value As Boolean)
            m_Shadow = Value
        End Set
    End Property

    'Selected Instance
    Public Property SelectedItem() As N3DInstance.BaseInstance
        Get
            ' The selection is stored by the main instance collection, which raises
            ' onInstanceSelected when it changes.
            Return m_colMainInstance.SelectedItem
        End Get
        Set(ByVal Value As N3DInstance.BaseInstance)
            m_colMainInstance.SelectedItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Every instance of every type, from which the typed collections are taken.
    ''' </summary>
    Public ReadOnly Property AllInstances() As N3DInstance.Instances
        Get
            Return m_colMainInstance
        End Get
    End Property

    '2.0
    'Map collection
    <Browsable(False)> _
    Public ReadOnly Property Maps() As N3DMap.Maps
        Get
            Return m_colMap
        End Get
    End Property

    Public ReadOnly Property EnvironmentMap() As N3DMap.Color
        Get
            Return m_EnvironmentMap
        End Get
    End Property

    'Number of slices for creating the environment sphere
    Public Property EnvSLDetails() As Integer
        Get
            Return m_EnvSLDetails
        End Get
        Set(ByVal Value As Integer)

            m_EnvSLDetails = Value
            ' Also forwards the value to the environment sphere, which rebuilds its geosphere at
            ' that detail.
            m_EnvironmentObject.Details = Value

        End Set
    End Property

    'Remove item
    Public Overloads Sub Remove(ByRef Key As String)
        ' Removal goes through the main collection, whose onRemove handler clears the selection if
        ' the removed item was selected.
        m_colMainInstance.Remove(Key)
    End Sub

    'Remove item
    Public Overloads Sub Remove(ByVal objInstance As N3DInstance.BaseInstance)
        m_colMainInstance.Remove(objInstance)
    End Sub

    'Precalc scanline shadow
    '1=>Phong
    '2=>Wireframe
    Friend Sub PrecalcScanlineShadows(ByVal ScanLineType As ViewPort.RenderScanLineType, ByVal bOnlyScanLineInstancess As Boolean)
        ' Does nothing unless Shadow is on.
        If m_Shadow Then
            Dim camera As N3DInstance.BaseCamera
            ' For each visible light that casts shadows, all instances are transformed into that
            ' light's camera and its viewport is rendered in scanline, one light at a time.
            ' Afterwards the instances remain in the last light's space, so callers must transform
            ' them back, as RayTracing does.
            For Each light As N3DInstance.Light In m_colLight
                With light
                    If .Visible Then
                        If .CastShadow Then
                            'set light camera
                            camera = .LightCamera
                            'set camera position and rotation tha is equal for the base light
                            .UpdateCameraTransformation()

                            'Transform all
                            For Each Instance As N3DInstance.BaseInstance In m_colMainInstance
                                With Instance
                                    If .Visible Then
                                        If Not .Equals(camera) Then
                                            If .CanRender Then
                                                .Transform(camera)
                                            End If
                                        End If
                                    End If
                                End With
                            Next

                            ' ScanLineType is passed through unchanged to every light's viewport
                            ' render.
                            .LightViewPort.RenderViewportScanLine(Me, ScanLineType, False)

                        End If
                    End If
                End With
            Next
            camera = Nothing
        End If
    End Sub

    'Add before add
    Friend Sub onInstanceAdding(ByVal Item As N3DInstance.BaseInstance)
        RaiseEvent InstanceAdding(Item)
    End Sub

    'Select new item
    Private Sub m_colMainInstance_onInstanceSelected(ByVal Item As N3DInstance.BaseInstance) Handles m_colMainInstance.onInstanceSelected
        ' Forwards the collection's selection change to the scene's listeners.
        RaiseEvent onSelection(Item)
    End Sub

    Private Sub m_colMaterial_onRemove(ByVal source As N3DElement.BaseElement) Handles m_colMaterial.onRemove
        RaiseEvent onRemoveMaterial(source)
    End Sub


    'seleziona e cancella il nodo selezionato
    Private Sub m_colMainInstance_onRemove(ByVal source As N3DElement.BaseElement) Handles m_colMainInstance.onRemove
        ' The selection is cleared for listeners only when the removed element was the selected
        ' one and is an instance.
        If source.Equals(m_colMainInstance.SelectedItem) Then
            If TypeOf source Is N3DInstance.BaseInstance Then RaiseEvent onSelection(Nothing)
        End If
    End Sub


#Region "NotSupportedMembers"

    ''' <summary>
    ''' The overrides in this region throw NotSupportedException on get and set and are hidden from
    ''' designers and code completion, because a Scene has no placement, shape, material or render
    ''' flags of its own.
    ''' </summary>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property CanFireEventsMouse() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property CanRender() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property CanRenderScanline() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property CanSelect() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Color() As N3DColor.ColorF
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As N3DColor.ColorF)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property Father() As N3DInstance.BaseInstance
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As N3DInstance.BaseInstance)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Material() As N3DMaterial.BaseMaterial
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As N3DMaterial.BaseMaterial)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property Parent() As N3DInstance.Instances
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As N3DInstance.Instances)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Position() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property QuaternionTransform() As Quaternion
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Quaternion)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Rotation() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Scale() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property Selected() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property Shape() As N3DShape.BaseShape
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As N3DShape.BaseShape)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property Size() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides Property Visible() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property MatrixTrasform() As Matrix4
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal Value As Matrix4)
            Throw New NotSupportedException
        End Set
    End Property

    ''' <summary>
    ''' The read-only links and derived transform and bounding data throw as well.
    ''' </summary>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides ReadOnly Property PositionLink() As N3DNode.N3DConnection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides ReadOnly Property RotationLink() As N3DNode.N3DConnection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides ReadOnly Property ScaleLink() As N3DNode.N3DConnection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides ReadOnly Property SizeLink() As N3DNode.N3DConnection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides ReadOnly Property HierarchyTransform() As typeTransform
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides ReadOnly Property PrecalcShape() As N3DShape.N3DPrecalc.BasePrecalc
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    <Browsable(False)> _
    Public Overrides ReadOnly Property TransformedBoundBox() As BoundingBox
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <Browsable(False)> _
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Overrides Property ZOrder() As Short
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Short)
            Throw New NotSupportedException
        End Set
    End Property
#End Region

#Region "XML"

    ''' <summary>
    ''' Describes the file type as the N3Dv1.N3DXML.Scene schema, with the shared N3Dv1.N3DXML
    ''' schema as its inner schema.
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
        Dim Schema As New N3DXML.N3DSchemaType("N3Dv1.N3DXML.Scene", "Schemas/N3Dv1.N3DXML.Scene.xsd", Nothing, 1.0F, "")
        Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0F, ""))
        Dim FileType As New N3DXML.N3DFileType(Schema, "N3Dv1.Scene")
        Return FileType
    End Function

    ''' <summary>
    ''' Registers three Scene schema revisions, newest first. The 2.1 and 2.0 revisions add the map
    ''' collection schema to the four base inner schemas that 1.0 also has.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
        Dim Schema As N3DXML.N3DSchemaType

        '2.1
        Schema = New N3DXML.N3DSchemaType("N3Dv1.Scene", "Schemas/N3Dv1.Scene.v2.1.xsd", Nothing, 2.1F, "scn")
        Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
        Schemas.Add(Schema)

        '2.0
        Schema = New N3DXML.N3DSchemaType("N3Dv1.Scene", "Schemas/N3Dv1.Scene.v2.0.xsd", Nothing, 2.0F, "scn")
        Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0F, ""))
        Schemas.Add(Schema)

        '1.0
        Schema = New N3DXML.N3DSchemaType("N3Dv1.Scene", "Schemas/N3Dv1.Scene.v1.0.xsd", Nothing, 1.0F, "scn")
        Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(Schema)
    End Sub

    Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
        ' The hash code, used as a key, skips a scene already collected, so repeated visits do not
        ' add its classes twice.
        If v_colClass.Contains(CStr(GetHashCode())) Then Exit Sub
        MyBase.GetClasses(v_colClass)
        ' After the base classes, each map adds its own classes.
        For Each Map As N3DMap.BaseMap In m_colMap
            Map.GetClasses(v_colClass)
        Next
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' Without a namespace, the scene is written as the base node element n3dnode with xsi type
        ' nt:scene.
        If v_MainElementNS <> "" Then
            MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
        Else
            MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:scene", "nt", True)
        End If
    End Sub

    ''' <summary>
    ''' After the base content, writes a maps element holding all maps and a raytracing element
    ''' whose attributes come from WriteRTAttributes. ReadXml_NextSibling reads both back by their
    ''' local names.
    ''' </summary>
    Protected Overrides Sub WriteXml_NextSibling(ByVal writer As XmlWriter)
        MyBase.WriteXml_NextSibling(writer)

        'Maps
        writer.WriteStartElement("maps", "N3Dv1.Scene")
        writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:maps")
        m_colMap.WriteXml(writer)
        writer.WriteEndElement()

        'Raytracing parameters
        writer.WriteStartElement("raytracing", "N3Dv1.Scene")
        Dim Attributes As New N3DXML.N3DXMLAttributes
        WriteRTAttributes(Attributes)
        For Each RTAttribute As N3DXML.N3DXMLAttribute In Attributes
            writer.WriteStartAttribute(RTAttribute.Name)
            writer.WriteValue(RTAttribute.Value)
            writer.WriteEndAttribute()
        Next
        Attributes.Dispose()
        writer.WriteEndElement()
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Attributes.Add(New N3DXML.N3DXMLAttribute("name", m_Name))
    End Sub

    Private Sub WriteRTAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Attributes.Add(New N3DXML.N3DXMLAttribute("backgroundcolor", m_RTParameters.BackGroundColor.ToString()))
        ' Octree is written with the English culture and in lowercase, for example true.
        Attributes.Add(New N3DXML.N3DXMLAttribute("octree", m_RTParameters.Octree.ToString(modNow3D.g_EngCultureInfo).ToLower()))
        ' Enum values are written by member name, for example GeometricAdaptive.
        Attributes.Add(New N3DXML.N3DXMLAttribute("antialiasing", m_RTParameters.Antialiasing.ToString()))
        Attributes.Add(New N3DXML.N3DXMLAttribute("antialiasthreshold", m_RTParameters.AntialiasThreshold.ToString()))
    End Sub

    Friend Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
        ' The scene always passes False for bJumpItSelf, ignoring the caller's value, while each
        ' map is asked with True.
        MyBase.GetNodes(NodeList, False)
        For Each Map As N3DMap.BaseMap In m_colMap
            Map.GetNodes(NodeList, True)
        Next
    End Sub

    Public Overloads Function Load(ByVal v_FileName As String) As Scene
        ' Loads through the base loader and casts the result to Scene.
        Return CType(MyBase.Load(v_FileName, True), Scene)
    End Function

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        MyBase.SetReaderMainTag(v_MainElementTag)
    End Sub

    Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As XmlReader)
        MyBase.ReadXml_NextSibling(LocalName, reader)
        Dim Attributes As N3DXML.N3DXMLAttributes
        Select Case LocalName
            Case "maps"
                ' Maps are read through a subtree reader, so the map collection sees only its own
                ' element.
                m_colMap.ReadXml(reader.ReadSubtree())
            Case "raytracing"
                ' The attributes of the raytracing element are collected from the reader, applied,
                ' and then released.
                Attributes = New N3DXML.N3DXMLAttributes(reader)
                ReadRTAttributes(Attributes)
                Attributes.Dispose()
        End Select
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        ' Read with True, and applied only when a value comes back.
        Dim Value As String = Attributes.Read("name", True)
        If Value IsNot Nothing Then m_Name = Value
    End Sub

    Private Sub ReadRTAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Dim Value As String

        If Not Attributes.Contains("backgroundcolor") Then
            Value = Attributes.Read("backgroundcolor", False)
            ' The background colour string is parsed through the Parse method of the current
            ' colour value.
            If Value IsNot Nothing Then m_RTParameters.BackGroundColor = m_RTParameters.BackGroundColor.Parse(Value)
        End If

        If Not Attributes.Contains("octree") Then
            Value = Attributes.Read("octree", False)
            If Value IsNot Nothing Then m_RTParameters.Octree = Boolean.Parse(Value)
        End If

        If Not Attributes.Contains("antialiasing") Then
            Value = Attributes.Read("antialiasing", False)
            'Old files use the previous enum names
            If m_FileVersion <= 2 Then
                Select Case Value
                    Case "RTAA4"
                        Value = "AA4"
                    Case "RTAAGeometricAdaptive"
                        Value = "GeometricAdaptive"
                    Case "RTAAHaltonAdaptive"
                        Value = "HaltonAdaptive"
                    Case Else
                        Value = "None"
                End Select
            End If
            ' [Enum].Parse throws on any name that is not a member of RTAntiAliasingEnum.
            If Value IsNot Nothing Then m_RTParameters.Antialiasing = CType([Enum].Parse(GetType(RTAntiAliasingEnum), Value), RTAntiAliasingEnum)
        End If

        If Not Attributes.Contains("antialiasthreshold") Then
            Value = Attributes.Read("antialiasthreshold", False)
            ' [Enum].Parse throws on any name that is not a member of ThreeStates.
            If Value IsNot Nothing Then m_RTParameters.AntialiasThreshold = CType([Enum].Parse(GetType(ThreeStates), Value), ThreeStates)
        End If
    End Sub

#End Region

    'Environment map linked or unlinked
    Private Sub m_EnvironmentMap_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_EnvironmentMap.onLinked
        ' Runs when the environment map's input is linked or unlinked. The sphere is shown only
        ' while a link exists, and the same link is passed to its material's ambient map, so that
        ' material must be an N3DMaterial.Surface.
        m_EnvironmentObject.Visible = Not (m_EnvironmentMap.InConnection.LinkedConnection Is Nothing)
        CType(m_EnvironmentObject.Material, N3DMaterial.Surface).AmbientMap.InConnection.LinkedConnection = m_EnvironmentMap.InConnection.LinkedConnection
    End Sub

End Class
