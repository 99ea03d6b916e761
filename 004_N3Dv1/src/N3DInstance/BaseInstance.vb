' Places a shape in a scene as a node with position, rotation, scale, size, a quaternion and an
' extra matrix, and links it to a father instance, a shape and a material through node connections
' rather than plain fields. Setting a transform property raises BeforeTransformationChange and
' then writes the value to a Point3D link. The link's onValueChanged handler clamps the value,
' records undo and calls Refresh_Trasform. Refresh_Trasform copies the father's transform list,
' appends this instance's entry, rebuilds the hierarchy matrices in Refresh_Matrix and then
' refreshes each child. Transform must be called with a camera before the camera-space queries are
' current, and it calls FinishCompute once to build the bounds. Undo records and XML attributes
' use the string forms of the same values, with rotation kept in degrees there and in hundredths
' in m_Rotation.
Imports N3Dv1.N3DConstraint.Instance
Imports N3Dv1.N3DShape.N3DPrecalc
Imports N3Dv1.N3DShape
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DColor

Namespace N3DInstance

<N3DXML.FileSchema("N3Dv1.N3DXML.Instance")> _
Partial Public MustInherit Class BaseInstance
    Inherits BaseNode
    Implements N3DUndo.IUndo(Of BaseInstance.UndoAction)

#Region "Protected/Internal Varibles..."
    '________Oggetti____________________________________________________________________
    Protected WithEvents m_Shape As BaseShape
    ''' <summary>
    ''' Per-instance data built by the shape in GetPrecalcInstance. It is disposed and rebuilt
    ''' whenever the shape changes or is replaced.
    ''' </summary>
    Private m_PrecalcShape As BasePrecalc
    Protected m_Parent As Instances
    Private m_bSelected As Boolean
    Protected m_ZOrder As Short
    Private m_bVisible As Boolean

    ''' <summary>
    ''' Capability switches that start True in Initialize. Selection reads m_CanSelect and refuses
    ''' to select when it is False; the others are only stored and returned by their properties
    ''' here.
    ''' </summary>
    Protected m_CanSelect As Boolean, m_CanRender As Boolean, m_CanRenderWireframe As Boolean, _
                m_CanRenderScanline As Boolean, m_CanFireEventsMouse As Boolean
    '____________________________________________________________________________________

    '____Boundig Box_____________________________________________________________________
    Private m_bFinishCompute As Boolean, m_arTrasformList() As TrasformList
    ''' <summary>
    ''' m_Bound is the shape's native box scaled by this instance's own m_Scale, without the
    ''' hierarchy, and is filled by Refresh_BoundingBox. m_TransformedBoundBox is written only from
    ''' outside through Set_TransformedBoundBox.
    ''' </summary>
    Private m_Bound As BoundingBox, m_TransformedBoundBox As BoundingBox

    ''' <summary>
    ''' The camera from the last Transform call. It is cleared when the camera raises Changed, so
    ''' get_PerspectiveCenter throws until Transform is called again.
    ''' </summary>
    Private WithEvents m_objCameraRender As BaseCamera


    ''' <summary>
    ''' Camera-dependent matrices, rebuilt by every Transform call. m_PointOriginMatrix is the
    ''' product of the two inverses in reverse order, so it is the inverse of m_TransformMatrix and
    ''' takes camera-space points back to this instance's local space.
    ''' </summary>
    Private m_PointOriginMatrix As Matrix4, m_HierarchyTransform As typeTransform, _
                m_NormalOriginMatrix As Matrix4, m_NormalTransformMatrix As Matrix4
    Private m_TransformMatrix As Matrix4, m_RotationTransformMatrix As Matrix4
    ''' <summary>
    ''' m_MatrixTrasform is the extra matrix multiplied last into the object and rotation matrices.
    ''' m_MatrixQuaternion is overwritten by every Build_TransformMatrix call and then read by
    ''' Build_RotationMatrix.
    ''' </summary>
    Protected m_MatrixTrasform As Matrix4, m_MatrixQuaternion As Matrix4

    ''' <summary>
    ''' m_Rotation holds the angles in hundredths of a degree, which is the form used for the sine
    ''' and cosine lookups and the rotation matrices. m_RotationAppo holds the same angles in
    ''' degrees for the Rotation property, undo and XML. For example, 45.5 degrees is stored as
    ''' 4550.
    ''' </summary>
    Protected m_Quaternion As Quaternion, m_Rotation As Point3D
    Private m_RotationAppo As Point3D
    ''' <summary>
    ''' Each transform value has a Point3D connection as its entry point. The property setters write
    ''' only to the link, and the fields change in the matching onValueChanged handler below.
    ''' </summary>
    Private WithEvents m_RotationLink As New N3DNode.N3DConnection.Point3D(Nothing)
    Protected m_Position As Point3D
    Private WithEvents m_PositionLink As New N3DNode.N3DConnection.Point3D(Nothing)
    Protected m_Scale As Point3D
    Private WithEvents m_ScaleLink As New N3DNode.N3DConnection.Point3D(Nothing)
    Private WithEvents m_SizeLink As New N3DNode.N3DConnection.Point3D(Nothing)


    ''' <summary>
    ''' m_ObjectTrasformIndex is this instance's slot in m_arTrasformList. Slots 0 to index-1 belong
    ''' to the ancestors, so an instance under a root that sits directly in the Scene has index 1.
    ''' </summary>
    Private m_ObjectTrasformIndex As Integer, m_ObjectMatrix As Matrix4
    Private m_ObjectTraslateMatrix As Matrix4, m_ObjectScaleMatrix As Matrix4, _
                m_ObjectRotationMatrix As Matrix4
    Private m_ObjectTextureMatrix As Matrix4, m_PointToTextureMatrix As Matrix4

    ''' <summary>
    ''' Length of the diagonal of m_Bound, recomputed by Refresh_BoundingBox.
    ''' </summary>
    Private m_MaxSectionObject As Single

    ''' <summary>
    ''' Results of Transform in camera space: the origin, the unit direction of local +Z, the
    ''' inverse of that direction, and Size multiplied by the ancestors' scale.
    ''' </summary>
    Protected m_TransformedSize As Point3D, m_TransformedPosition As Point3D, _
                m_TransformedRotation As Point3D, m_InverseTransformedRotation As Point3D
    '__________________________________________________________________________________

    Private m_Constraints As Constraints

    Protected m_Color As ColorF

    ''' <summary>
    ''' m_Father is set only by the Father connection handler and by CleanFather. m_Children holds
    ''' the instances whose own m_Father is this one.
    ''' </summary>
    Private m_Father As BaseInstance
    Private m_Children As Children
    ''' <summary>
    ''' Flag stored and returned for other classes in the assembly; nothing in this class reads it.
    ''' </summary>
    Private m_onRemovingInstance As Boolean

    ' limiti size istanze
    Protected m_Material As BaseMaterial
    ''' <summary>
    ''' Limits on an instance's size along any axis. The scale and size handlers recompute the scale
    ''' so that native extent times scale stays between 0.001 and 800000.
    ''' </summary>
    Private Const cstMaxSize As Integer = 800000
    Private Const cstMinSize As Single = 0.001

    '________Connections____________________________________________________________
    Private WithEvents m_ConnFather As N3DNode.N3DConnection.BaseInstance
    ''' <summary>
    ''' Input connections created in Initialize under the keys Father, Shape and Material. Their
    ''' onLinked handlers are the only places that change m_Father, m_Shape and m_Material.
    ''' </summary>
    Private WithEvents m_ConnShape As N3DNode.N3DConnection.BaseShape
    Private WithEvents m_ConnMaterial As N3DNode.N3DConnection.BaseMaterial
    '_______________________________________________________________________________

#End Region

#Region "Public Events..."
    Public Event Changed()
    ''' <summary>
    ''' Raised by every transform setter and by CopyTransformation before anything changes. A
    ''' handler that sets bCancel to True leaves the instance untouched and records no undo entry.
    ''' </summary>
    Public Event BeforeTransformationChange(ByRef bCancel As Boolean)

    ''' <summary>
    ''' Raised with Nothing arguments by Selection, and with this instance and the viewport
    ''' arguments by Fire_onSelection.
    ''' </summary>
    Public Event onSelection(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event onBeforeSelection()

    Public Event MouseEnter(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseMove(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseLeave(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseDown(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseUp(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseClick(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
    Public Event MouseDoubleClick(ByVal sender As Object, ByVal e As ViewPort.ViewportEventArgs)
#End Region

    Public Sub New()
        ' modNow3D.Initialize runs before Initialize, because Initialize ends in Refresh_Trasform,
        ' which already calls modNow3D.N3DSin and N3DCos.
        modNow3D.Initialize()

        Call Initialize()
    End Sub

    ''' <summary>
    ''' Runs from New and again from Clear, after BaseNode has made new connection collections. The
    ''' Father, Shape and Material inputs and the Instance output are the connections the properties
    ''' link through. The instance starts visible, selectable and renderable, with no
    ''' transformation, and its transform list is built at once.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "Instance"
            m_ConnFather = New N3DNode.N3DConnection.BaseInstance(Me)
            m_ConnShape = New N3DNode.N3DConnection.BaseShape(Me)
            m_ConnMaterial = New N3DNode.N3DConnection.BaseMaterial(Me)
            m_colInConnection.Add(CType(m_ConnFather, N3DNode.N3DConnection.BaseConnection), "Father", False)
            m_colInConnection.Add(CType(m_ConnShape, N3DNode.N3DConnection.BaseConnection), "Shape", False)
            m_colInConnection.Add(CType(m_ConnMaterial, N3DNode.N3DConnection.BaseConnection), "Material", False)
            Dim con As New N3DNode.N3DConnection.BaseInstance(Me)
            con.SetValue(Me)
            m_colOutConnection.Add(CType(con, N3DNode.N3DConnection.BaseConnection), "Instance", False)

            m_Children = New Children(Me)
            m_Constraints = New Constraints(Me)

            m_Position = Point3D.Zero
            m_Rotation = Point3D.Zero
            m_RotationAppo = Point3D.Zero
            m_Scale = Point3D.One
            m_Quaternion = New Quaternion(0, 0, 0, 1)
            m_MatrixTrasform = Matrix4.GetIdentity
            m_MatrixQuaternion = Matrix4.GetIdentity
            m_Color = ColorF.One

            m_bVisible = True
            m_bSelected = False
            m_CanSelect = True
            m_CanRender = True
            m_CanRenderWireframe = True
            m_CanRenderScanline = True
            m_CanFireEventsMouse = True

            ' When m_Father is Nothing, as it is after New, this builds a one-entry transform list
            ' from the defaults set above, so the hierarchy matrices exist before the first
            ' Transform call.
            Call Refresh_Trasform()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' MyBase.Clear runs first so that the Add calls in Initialize, with the keys Father, Shape,
    ''' Material and Instance, go into the emptied collections.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            Call MyBase.Clear()

            ' restart all variable like a new instance
            Call Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' With disposing True, this tells the parent collection first, then unlinks the shape and
    ''' material, disposes the children and constraints, and detaches from the father. The fields
    ''' are cleared in either case before the base class runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Dim ObjChild As BaseInstance, ObjConstraint As N3DElement.BaseElement

        If Not m_Disposed Then
            If disposing Then

                ' The parent collection is told before anything is torn down, while the instance
                ' still has its shape, material and key.
                If Not m_Parent Is Nothing Then
                    m_Parent.onInstanceBeforeDispose(Me)
                End If

                ' remove dependencies
                m_ConnShape.LinkedConnection = Nothing

                ' The material is held in a local variable because unlinking the connection can
                ' change m_Material. The material is disposed only when no other client uses it
                ' and it belongs to no collection.
                If Not m_Material Is Nothing Then
                    Dim objMaterial As BaseMaterial = m_Material
                    m_ConnMaterial.LinkedConnection = Nothing


                    If Not objMaterial Is Nothing Then
                        If objMaterial.ClientCount = 0 And objMaterial.Parent Is Nothing Then objMaterial.Dispose()
                        objMaterial = Nothing
                    End If
                End If

                ' Each child is disposed along with its father, so disposing a root removes its
                ' whole subtree.
                If m_Children.Count > 0 Then
                    For Each ObjChild In m_Children
                        Call ObjChild.Dispose()
                    Next
                End If

                Call m_Children.Dispose()

                If m_Constraints.Count > 0 Then
                    For Each ObjConstraint In m_Constraints
                        ObjConstraint.Dispose()
                    Next
                End If
                Call m_Constraints.Dispose()


                ' remove da recive events father
                Call CleanFather()

                ' The per-instance transform list is released. The same field is cleared again
                ' below for the case where disposing is False.
                If Not m_arTrasformList Is Nothing Then
                    ' clear vector trasform list
                    m_arTrasformList = Nothing
                End If
            End If

            m_Shape = Nothing
            m_PrecalcShape = Nothing
            m_Material = Nothing
            m_arTrasformList = Nothing

            m_Children = Nothing
            m_Constraints = Nothing
        End If


        ' Base disposal runs after this class has cleared its own references, and m_Disposed is
        ' set last so that a second call skips all of the work above.
        MyBase.Dispose(disposing)

        m_Disposed = True
    End Sub

#Region "Property of BaseInstance..."
    Friend Property onRemovingInstance() As Boolean
        Get
            Return m_onRemovingInstance
        End Get
        Set(ByVal Value As Boolean)
            m_onRemovingInstance = Value
        End Set
    End Property

    Friend ReadOnly Property TransformedPosition() As Point3D
        Get
            Return m_TransformedPosition
        End Get
    End Property
    Friend ReadOnly Property TransformedRotation() As Point3D
        Get
            Return m_TransformedRotation
        End Get
    End Property

    Friend ReadOnly Property CameraRender() As BaseCamera
        Get
            Return m_objCameraRender
        End Get
    End Property

    Friend ReadOnly Property TransformedSize() As Point3D
        Get
            Return m_TransformedSize
        End Get
    End Property

    ''' <summary>
    ''' Returns a shallow copy made by Array.Clone, or Nothing before the first refresh. A child
    ''' extends its own list from this copy, so growing the child's array never changes the
    ''' father's.
    ''' </summary>
    Public Function Get_TrasformItem() As TrasformList()
        If m_arTrasformList Is Nothing Then Return Nothing

        Return CType(m_arTrasformList.Clone, TrasformList())
    End Function

    ''' <summary>
    ''' Stores a copy of the caller's array. ByRef is only the declaration here, because the
    ''' caller's array is not written to.
    ''' </summary>
    Public Sub Set_TrasformItem(ByRef arItem() As TrasformList)
        m_arTrasformList = CType(arItem.Clone, TrasformList())
    End Sub

    Friend Sub Set_TransformedBoundBox(ByVal Value As BoundingBox)
        m_TransformedBoundBox = Value
    End Sub

    ''' <summary>
    ''' Applies only the ancestors' transforms (slots 0 to index-1) to the local position. The
    ''' result is the instance's origin in the space of its topmost ancestor.
    ''' </summary>
    Public Function Get_AbsolutePosition() As Point3D
        Return m_HierarchyTransform.TransformOnlyChild.VertexMultiply(m_Position)
    End Function

#Region "Transformation Sub..."
    ' ####################################
    '           trasformazione di una istanza
    ' ####################################
    Public Sub Transform(ByVal objCamera As BaseCamera)
        ' Builds all camera-dependent matrices from the hierarchy and the camera's own transforms.
        ' The first call also runs FinishCompute, so the bounds exist before rendering.
        Try
            If Not m_bFinishCompute Then Call FinishCompute()

            ' The check comes after FinishCompute, so a Nothing camera still marks the bounds as
            ' computed before the exception is raised.
            If objCamera Is Nothing Then Throw New N3DException.ScreenBufferNothingException()


            m_objCameraRender = objCamera

            Dim CameraTransformation As typeTransform
            CameraTransformation = m_objCameraRender.CameraTransform

            ' Inverse of camera times hierarchy, used to take camera-space points back to local
            ' space in Get_OriginPoint and in the texture mapping below.
            m_PointOriginMatrix = m_HierarchyTransform.InverseTransform * CameraTransformation.InverseTransform

            m_NormalOriginMatrix = m_HierarchyTransform.InverseRotationScale * CameraTransformation.InverseRotation


            ' Normals are carried by the transposed adjoints, which match the transposed inverses
            ' up to a scale factor; Get_TransformNormal normalizes afterwards. The factors are in
            ' the same order as m_TransformMatrix.
            m_NormalTransformMatrix = Matrix4.Transpose_adjoint(CameraTransformation.Transform) * _
                                        Matrix4.Transpose_adjoint(m_HierarchyTransform.Transform)
            m_TransformMatrix = CameraTransformation.Transform * m_HierarchyTransform.Transform

            ' The texture matrix is built from the shape's native bounds and then composed with
            ' the point-origin matrix. Get_WorldToTextureSpace therefore goes straight from camera
            ' space to texture space.
            m_ObjectTextureMatrix = Build_TextureMatrix()
            m_PointToTextureMatrix = m_ObjectTextureMatrix * m_PointOriginMatrix


            ' The local origin carried through the full matrix, which is the instance's position
            ' as the camera sees it.
            m_TransformedPosition = m_TransformMatrix.VertexMultiply(New Point3D(0, 0, 0))

            m_RotationTransformMatrix = CameraTransformation.Rotation * m_HierarchyTransform.Rotation

            ' Local +Z carried through the rotation products only, then normalized, which gives
            ' the facing direction as a unit vector.
            m_TransformedRotation = m_RotationTransformMatrix.VertexMultiply(New Point3D(0, 0, 1))
            m_TransformedRotation.Normalize()

            m_InverseTransformedRotation = m_TransformedRotation
            m_InverseTransformedRotation.Invert()

            Dim vTrasfSize As Point3D
            ' Multiplying (1,1,1) by the ancestors' scale product gives their combined scale per
            ' axis. With a parent scale of 2 on X and a Size.X of 3, TransformedSize.X is 6.
            vTrasfSize = m_HierarchyTransform.ScaleOnlyChild.VertexMultiply(New Point3D(1, 1, 1))
            Dim vSize As Point3D
            vSize = Size
            m_TransformedSize.X = vTrasfSize.X * vSize.X
            m_TransformedSize.Y = vTrasfSize.Y * vSize.Y
            m_TransformedSize.Z = vTrasfSize.Z * vSize.Z

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds this instance's transform list and hierarchy matrices, then recurses into the
    ''' children and raises Changed. With no argument, the list comes from the father. With an
    ''' array, the array is adopted as it is and its last entry is treated as this instance, with
    ''' angles in degrees and a uniform Scale factor.
    ''' </summary>
    Public Overridable Sub Refresh_Trasform(Optional ByRef v_arTrasformList() As TrasformList = Nothing)
        Dim Child As BaseInstance
        Try

            ' Under a father that is not the Scene, the list is the father's copy plus one new
            ' slot. Under the Scene or with no father, it is a single slot. A father that has no
            ' list yet ends the call early, before any matrix, child or Changed event is touched.
            If v_arTrasformList Is Nothing Then
                ' create array size and set default data 
                If Not m_Father Is Nothing Then
                    If Not TypeOf (m_Father) Is Scene Then
                        m_arTrasformList = m_Father.Get_TrasformItem()
                        ' if ==Nothing --> terzo costruttore
                        If m_arTrasformList Is Nothing Then Exit Sub

                        ' ReDim Preserve keeps the ancestors' entries and their stored matrices.
                        ' The new last slot starts from the default value of TrasformList and is
                        ' filled just below.
                        ReDim Preserve m_arTrasformList(UBound(m_arTrasformList) + 1)

                        m_ObjectTrasformIndex = UBound(m_arTrasformList)

                    Else

                        ' A Scene father contributes no entry of its own, so a top-level instance
                        ' starts a new list exactly as one with no father does.
                        ReDim m_arTrasformList(0)
                        m_arTrasformList(0) = TrasformList.Default

                        m_ObjectTrasformIndex = 0
                    End If
                Else
                    ReDim m_arTrasformList(0)
                    m_arTrasformList(0) = TrasformList.Default

                    m_ObjectTrasformIndex = 0
                End If


                ' set default value array trasform item
                With m_arTrasformList(m_ObjectTrasformIndex)
                    .PosX = m_Position.X
                    .PosY = m_Position.Y
                    .PosZ = m_Position.Z

                    .AngX = m_Rotation.X
                    .AngY = m_Rotation.Y
                    .AngZ = m_Rotation.Z

                    ' The lookups take integer hundredths of a degree from m_Rotation, so any
                    ' fraction below 0.01 degree is dropped by CInt.
                    .Sin_RotX = modNow3D.N3DSin(CInt(m_Rotation.X))
                    .Sin_RotY = modNow3D.N3DSin(CInt(m_Rotation.Y))
                    .Sin_RotZ = modNow3D.N3DSin(CInt(m_Rotation.Z))
                    .Cos_RotX = modNow3D.N3DCos(CInt(m_Rotation.X))
                    .Cos_RotY = modNow3D.N3DCos(CInt(m_Rotation.Y))
                    .Cos_RotZ = modNow3D.N3DCos(CInt(m_Rotation.Z))

                    .ScaleX = m_Scale.X
                    .ScaleY = m_Scale.Y
                    .ScaleZ = m_Scale.Z
                    .Scale = 1
                    ' UseRotation is False only when all three angles are exactly zero.
                    .UseRotation = Not (m_Rotation.X = 0 And m_Rotation.Y = 0 And m_Rotation.Z = 0)

                    ' Only the quaternion is stored in the list entry. m_MatrixTrasform stays in
                    ' the field and is multiplied in by the Build_ functions.
                    .Quaternion = m_Quaternion
                End With
            Else
                ' get array from child
                m_arTrasformList = v_arTrasformList

                ' get index of trasform due istance 
                m_ObjectTrasformIndex = UBound(m_arTrasformList)

                ' The adopted array is shared, not copied, so the conversions in this block change
                ' the caller's last entry too. A caller that passes the same array twice would
                ' have its angles multiplied by 100 twice.
                With m_arTrasformList(UBound(m_arTrasformList))
                    ' scala angolo che arriva in forma 1 - 36000
                    .AngX *= 100
                    .AngY *= 100
                    .AngZ *= 100

                    ' After the multiplication the angles are in hundredths, the same form as the
                    ' branch above. An input of 45 becomes 4500 before the lookups.
                    .Sin_RotX = modNow3D.N3DSin(CInt(.AngX))
                    .Sin_RotY = modNow3D.N3DSin(CInt(.AngY))
                    .Sin_RotZ = modNow3D.N3DSin(CInt(.AngZ))
                    .Cos_RotX = modNow3D.N3DCos(CInt(.AngX))
                    .Cos_RotY = modNow3D.N3DCos(CInt(.AngY))
                    .Cos_RotZ = modNow3D.N3DCos(CInt(.AngZ))

                    ' The uniform Scale factor is folded into the per-axis scales. ScaleX 2 with
                    ' Scale 1.5 becomes 3, which is what Build_ScaleMatrix will use.
                    .ScaleX *= .Scale
                    .ScaleY *= .Scale
                    .ScaleZ *= .Scale
                End With


            End If

            ' refresh matrix istance
            Call Refresh_Matrix()


            ' re-call child for refresh son trasform
            For Each Child In m_Children
                ' Children run after Refresh_Matrix, because each child copies this list through
                ' Get_TrasformItem and needs the matrices just stored in it.
                Child.Refresh_Trasform()
            Next

            ' Changed is raised only after the whole subtree below this instance has been
            ' refreshed.
            RaiseEvent Changed()


        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Gives the local transform in the form that the array branch of Refresh_Trasform accepts:
    ''' angles divided back to degrees, Scale set to 1, and no sines, cosines or matrices. An
    ''' m_Rotation.X of 4500 comes back as AngX 45.
    ''' </summary>
    Public Function get_TransformList() As TrasformList
        Dim RetTrasform As TrasformList = TrasformList.Default
        With RetTrasform
            .PosX = m_Position.X
            .PosY = m_Position.Y
            .PosZ = m_Position.Z

            .AngX = m_Rotation.X / 100
            .AngY = m_Rotation.Y / 100
            .AngZ = m_Rotation.Z / 100

            .ScaleX = m_Scale.X
            .ScaleY = m_Scale.Y
            .ScaleZ = m_Scale.Z
            .Scale = 1
            ' UseRotation is tested on the converted angles, so it is True for any non-zero
            ' hundredth.
            .UseRotation = Not (.AngX = 0 And .AngY = 0 And .AngZ = 0)

            .Quaternion = m_Quaternion
        End With

        Return RetTrasform
    End Function

#End Region

#End Region

#Region "Property of Istance..."
    '____________________________________________________________________________________________________________
    '           Visible
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property Visible() As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal Value As Boolean)
            ' Visible, Color, QuaternionTransform and the link handlers all use the same bracket:
            ' PushActionStart before the value changes and PushActionEnd after it.
            Dim nPos As Integer = PushActionStart(UndoAction.visible)
            m_bVisible = Value
            PushActionEnd(nPos)
        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '            Shape
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance"), System.ComponentModel.DefaultValue(CType(Nothing, Object))> _
    Public Overridable Property Shape() As N3DShape.BaseShape
        Get
            Return m_Shape
        End Get
        Set(ByVal Value As N3DShape.BaseShape)
            ' The shape is not stored here. The shape's Shape output is linked to m_ConnShape, and
            ' m_Shape changes in m_ConnShape_onLinked.
            If Not Value Is Nothing Then
                m_ConnShape.LinkedConnection = CType(Value.OutConnections("Shape"), N3DNode.N3DConnection.BaseShape)
            Else
                m_ConnShape.LinkedConnection = Nothing
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Overridable Property PrecalcShape() As BasePrecalc
        Get
            ' Nothing while no shape is set. It is rebuilt by m_Shape_ShapeUpdated.
            Return m_PrecalcShape
        End Get
    End Property
    '____________________________________________________________________________________________________________

    <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Overridable Property TransformedBoundBox() As BoundingBox
        Get
            Return m_TransformedBoundBox
        End Get
    End Property

    '____________________________________________________________________________________________________________
    '            Material
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance"), System.ComponentModel.DefaultValue(CType(Nothing, Object))> _
    Public Overridable Property Material() As N3DMaterial.BaseMaterial
        Get
            Return m_Material
        End Get
        Set(ByVal Value As N3DMaterial.BaseMaterial)
            ' As with Shape, only the connection is changed here, and m_Material is updated in
            ' m_ConnMaterial_onLinked.
            If Value Is Nothing Then
                m_ConnMaterial.LinkedConnection = Nothing
            Else
                m_ConnMaterial.LinkedConnection = CType(Value.OutConnections("Material"), N3DNode.N3DConnection.BaseMaterial)
            End If


        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           Father
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property Father() As BaseInstance
        Get
            Return m_Father
        End Get
        Set(ByVal Value As BaseInstance)
            ' Links to the father's output connection registered as Instance in Initialize. The
            ' reparenting and the transform refresh happen in m_ConnFather_onLinked.
            If Value Is Nothing Then
                m_ConnFather.LinkedConnection = Nothing
            Else
                m_ConnFather.LinkedConnection = CType(Value.OutConnections("Instance"), N3DNode.N3DConnection.BaseInstance)
            End If
        End Set
    End Property

    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property Parent() As Instances
        Get

            ' An instance placed directly in a collection returns that collection. A child without
            ' one walks up through its ancestors' Children collections to the Scene's
            ' AllInstances.
            If TypeOf (m_Parent) Is Instances Then Return m_Parent
            ' this part is temporaly for old gui (delphi)
            ' if is child search father
            If Not m_Father Is Nothing Then Return SearchTrueParent(m_Father.Children)

            Return Nothing

        End Get
        Set(ByVal value As Instances)
            Try
                ' Removing the instance from its collection also blanks its key, so a later Add to
                ' a father's Children uses an empty key.
                m_Parent = value
                ' clear key
                If m_Parent Is Nothing Then m_strKey = ""
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Climbs the hierarchy one Children collection at a time. For a grandchild of the Scene, the
    ''' first call reaches the child's father, which is not the Scene, and recurses on that father's
    ''' Parent. That either returns its collection directly or climbs again.
    ''' </summary>
    Private Function SearchTrueParent(ByVal objInstances As BaseInstances) As Instances
        If TypeOf (objInstances) Is Children Then
            Dim objParent As BaseInstance
            objParent = (CType(objInstances, Children)).InstanceFather

            If TypeOf (objParent) Is Scene Then
                Return (CType(objParent, Scene)).AllInstances
            Else
                ' objParent.Parent runs the Parent getter above, which can call this function
                ' again for the next level up.
                Return SearchTrueParent(objParent.Parent)
            End If
        ElseIf TypeOf (objInstances) Is Instances Then
            Return CType(objInstances, Instances)
        Else
            Return Nothing
        End If
    End Function

    ' proprietary property for detect child

    <System.ComponentModel.Category("Instance")> _
    Public ReadOnly Property Children() As BaseInstances
        Get
            ' Typed as BaseInstances, but Initialize always fills it with a Children collection
            ' whose InstanceFather is this instance.
            Return m_Children
        End Get
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           ZOrder
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Browsable(False)> _
        Public Overridable Property ZOrder() As Short
        Get
            Return m_ZOrder
        End Get
        Set(ByVal Value As Short)
            ' Stored only, with no undo or refresh.
            m_ZOrder = Value
        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           Scale
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property Scale() As Point3D
        Get
            Return m_Scale
        End Get
        Set(ByVal Value As Point3D)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                ' Only the link is written. m_ScaleLink_onValueChanged clamps the scale against
                ' the shape's extent and keeps Size in step.
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                m_ScaleLink.SetValue(Value)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           Size
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property Size() As Point3D
        Get
            ' Size is not a field. It is whatever the size link holds, and the scale handler
            ' writes it there after clamping.
            Return m_SizeLink.GetValue
        End Get
        Set(ByVal Value As Point3D)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                ' m_SizeLink_onValueChanged turns the size into a scale per axis, using the
                ' shape's native extent.
                m_SizeLink.SetValue(Value)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           Position
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property Position() As Point3D
        Get
            Return m_Position
        End Get
        Set(ByVal Value As Point3D)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                ' m_PositionLink_onValueChanged limits each coordinate and refreshes the
                ' transform.
                m_PositionLink.SetValue(Value)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try

        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '            Rotation
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property Rotation() As Point3D
        Get
            ' Return only the rotation appo value. No update this value.
            ' Updating rotation value when the quaternion change.
            Return m_RotationAppo
        End Get
        Set(ByVal Value As Point3D)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                ' The rotation handler limits each angle, keeps it in degrees in m_RotationAppo
                ' and in hundredths in m_Rotation.
                m_RotationLink.SetValue(Value)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Set
    End Property

    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property MatrixTrasform() As Matrix4
        Get
            Return m_MatrixTrasform
        End Get
        Set(ByVal Value As Matrix4)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                ' This extra matrix takes no undo entry. Refresh_Trasform is called directly,
                ' because there is no link for it.
                m_MatrixTrasform = Value
                Call Refresh_Trasform()

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Set
    End Property
    '____________________________________________________________________________________________________________

    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property QuaternionTransform() As Quaternion
        Get
            Return m_Quaternion
        End Get
        Set(ByVal Value As Quaternion)
            Dim bCancel As Boolean
            Try
                ' set default value of Cancel param
                bCancel = False
                RaiseEvent BeforeTransformationChange(bCancel)
                ' if value changeable
                If bCancel Then Exit Property

                ' The undo record is opened before m_Quaternion changes, so the value stored is
                ' the one in use before this call.
                Dim nPos As Integer = PushActionStart(UndoAction.quaternion)

                m_Quaternion = Value

                ' normalized quaternion
                m_Quaternion.Normalize()

                PushActionEnd(nPos)

                ' Refreshing rebuilds the list entry with the new quaternion and recomputes every
                ' matrix below this instance.
                Call Refresh_Trasform()

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Set
    End Property
    '____________________________________________________________________________________________________________

    <System.ComponentModel.Browsable(False)> _
        Public Overridable ReadOnly Property HierarchyTransform() As typeTransform
        Get
            ' Filled by Refresh_Matrix. Products with OnlyChild cover the ancestors only, and the
            ' others also include this instance.
            Return m_HierarchyTransform
        End Get
    End Property


    '____________________________________________________________________________________________________________
    '           Color
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property Color() As ColorF
        Get
            Return m_Color
        End Get
        Set(ByVal Value As ColorF)
            ' Color records undo but does not refresh any matrix.
            Dim nPos As Integer = PushActionStart(UndoAction.color)

            m_Color = Value
            PushActionEnd(nPos)
        End Set
    End Property
    '____________________________________________________________________________________________________________

    '____________________________________________________________________________________________________________
    '           Selected
    '____________________________________________________________________________________________________________
    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property Selected() As Boolean
        Get
            Return m_bSelected
        End Get
        Set(ByVal Value As Boolean)
            Dim objInstances As Instances

            ' Parent may climb the hierarchy, so a child placed under a father also finds the
            ' Scene's collection.
            objInstances = Parent

            ' Selecting hands the instance to the collection, which is expected to call Selection.
            ' Deselecting acts only when this instance is the current selection, and with no
            ' collection nothing changes.
            If Not objInstances Is Nothing Then
                ' if value is true (select)
                If Value Then
                    ' set selction object
                    objInstances.SelectedItem = Me

                ElseIf Not objInstances.SelectedItem Is Nothing Then

                    ' dopo select se automatic deselecta altra direttamente dall'instance
                    If objInstances.SelectedItem.Equals(Me) Then

                        ' m_bSelected is cleared before SelectedItem is emptied, so the flag is
                        ' already False by the time the collection reacts.
                        m_bSelected = False

                        objInstances.SelectedItem = Nothing

                    End If
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Called by the collection. onBeforeSelection is always raised, but when CanSelect is False
    ''' the instance is forced to unselected and False is returned whatever value was asked for.
    ''' </summary>
    Friend Function Selection(ByVal value As Boolean) As Boolean
        RaiseEvent onBeforeSelection()
        ' if can not select return false  
        If Not m_CanSelect Then
            m_bSelected = False
            Return False
        End If

        ' Otherwise the requested value is stored and reported, and onSelection is raised with
        ' Nothing arguments.
        m_bSelected = value


        RaiseEvent onSelection(Nothing, Nothing)

        Return value
    End Function

    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property CanSelect() As Boolean
        Get
            Return m_CanSelect
        End Get
        Set(ByVal Value As Boolean)
            ' Changing CanSelect does not clear a selection that already exists. It takes effect
            ' at the next Selection call.
            m_CanSelect = Value
        End Set
    End Property

    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property CanRender() As Boolean
        Get
            Return m_CanRender
        End Get
        Set(ByVal Value As Boolean)
            m_CanRender = Value
        End Set
    End Property
    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property CanRenderScanline() As Boolean
        Get
            Return m_CanRenderScanline
        End Get
        Set(ByVal Value As Boolean)
            m_CanRenderScanline = Value
        End Set
    End Property

    <System.ComponentModel.Category("Instance")> _
        Public Overridable Property CanRenderWireframe() As Boolean
        Get
            Return m_CanRenderWireframe
        End Get
        Set(ByVal Value As Boolean)
            m_CanRenderWireframe = Value
        End Set
    End Property

    <System.ComponentModel.Category("Instance")> _
    Public Overridable Property CanFireEventsMouse() As Boolean
        Get
            Return m_CanFireEventsMouse
        End Get
        Set(ByVal Value As Boolean)
            m_CanFireEventsMouse = Value
        End Set
    End Property


    <System.ComponentModel.Category("Instance")> _
    Public Overridable ReadOnly Property Constraints() As Constraints
        Get
            Return m_Constraints
        End Get
    End Property

#End Region

#Region "Private Sub of Manage Instance..."
    ''' <summary>
    ''' Camera-space matrices from the last Transform call, exposed inside the assembly for
    ''' rendering and picking.
    ''' </summary>
    Friend ReadOnly Property RotationTransformMatrix() As Matrix4
        Get
            Return m_RotationTransformMatrix
        End Get
    End Property

    Friend ReadOnly Property NormalTransformMatrix() As Matrix4
        Get
            Return m_NormalTransformMatrix
        End Get
    End Property

    Friend ReadOnly Property TransformMatrix() As Matrix4
        Get
            Return m_TransformMatrix
        End Get
    End Property

    Friend ReadOnly Property PointOriginMatrix() As Matrix4
        Get
            Return m_PointOriginMatrix
        End Get
    End Property

    ''' <summary>
    ''' Stores this instance's matrices into its own slot of the list, then forms each hierarchy
    ''' product by multiplying the slots in order from the topmost ancestor. Each product is
    ''' computed twice: once over slots 0 to index (full) and once over 0 to index-1 (OnlyChild),
    ''' each with its inverse.
    ''' </summary>
    Private Sub Refresh_Matrix()
        Dim RotationScaleMat As Matrix4, Tempmat As Matrix4
        RotationScaleMat = Matrix4.GetDefault
        Tempmat = Matrix4.GetDefault

        ' Refresh matrix istance object (index obj) m_ObjectTrasformIndex
        m_ObjectMatrix = Build_TransformMatrix(m_arTrasformList(m_ObjectTrasformIndex))
        ' save value
        m_arTrasformList(m_ObjectTrasformIndex).arMatrix = m_ObjectMatrix


        ' update gerarchy index only child
        m_HierarchyTransform.TransformOnlyChild.Identity()
        ' Ancestors only. Slot 0 is on the left, so for index 2 the product is M0*M1. These
        ' entries were stored by the ancestors' own refreshes and copied with the list.
        For I As Integer = 0 To m_ObjectTrasformIndex - 1
            m_HierarchyTransform.TransformOnlyChild = Matrix4.Multiply( _
                    m_HierarchyTransform.TransformOnlyChild, m_arTrasformList(I).arMatrix)
        Next
        ' refresh inverse original
        m_HierarchyTransform.InverseTransformOnlyChild.Inverse(m_HierarchyTransform.TransformOnlyChild)

        ' update gerarchy index
        m_HierarchyTransform.Transform.Identity()
        ' The full product also includes this instance's slot, which was filled just above. For
        ' index 2 it is M0*M1*M2.
        For I As Integer = 0 To m_ObjectTrasformIndex
            m_HierarchyTransform.Transform = Matrix4.Multiply(m_HierarchyTransform.Transform, _
                                                m_arTrasformList(I).arMatrix)
        Next
        ' refresh inverse original
        m_HierarchyTransform.InverseTransform.Inverse(m_HierarchyTransform.Transform)

        ' _______________ Traslation Matrix _______________________
        ' refresh matrix istance object (index obj) m_ObjectTrasformIndex
        m_ObjectTraslateMatrix = Build_TraslateMatrix(m_arTrasformList(m_ObjectTrasformIndex))
        ' save value
        m_arTrasformList(m_ObjectTrasformIndex).arTraslateMatrix = m_ObjectTraslateMatrix

        ' _______________ Scale Matrix _______________________

        ' refresh matrix istance object (index obj) m_ObjectTrasformIndex
        m_ObjectScaleMatrix = Build_ScaleMatrix(m_arTrasformList(m_ObjectTrasformIndex))
        ' save value
        m_arTrasformList(m_ObjectTrasformIndex).arScaleMatrix = m_ObjectScaleMatrix

        ' update gerarchy index
        m_HierarchyTransform.Scale.Identity()
        ' Scale alone is composed the same way. Transform reads ScaleOnlyChild from these products
        ' to compute TransformedSize.
        For I As Integer = 0 To m_ObjectTrasformIndex
            m_HierarchyTransform.Scale = Matrix4.Multiply( _
                m_HierarchyTransform.Scale, m_arTrasformList(I).arScaleMatrix)
        Next
        ' refresh inverse original
        m_HierarchyTransform.InverseScale.Inverse(m_HierarchyTransform.Scale)

        ' update gerarchy index only child
        m_HierarchyTransform.ScaleOnlyChild.Identity()
        For I As Integer = 0 To m_ObjectTrasformIndex - 1
            m_HierarchyTransform.ScaleOnlyChild = Matrix4.Multiply( _
                                m_HierarchyTransform.ScaleOnlyChild, m_arTrasformList(I).arScaleMatrix)
        Next
        m_HierarchyTransform.InverseScaleOnlyChild.Inverse(m_HierarchyTransform.ScaleOnlyChild)

        ' _______________ Rotation & Scale Matrix _______________________
        ' update gerarchy index only Child
        m_HierarchyTransform.RotationScaleOnlyChild.Identity()
        ' For each ancestor slot, its rotation matrix times its scale matrix, accumulated in
        ' order. This runs before this slot's rotation matrix is rebuilt, and the loop stops at
        ' index-1, so it reads only ancestor entries.
        For I As Integer = 0 To m_ObjectTrasformIndex - 1
            RotationScaleMat = Matrix4.Multiply( _
                                    m_arTrasformList(I).arRotationMatrix, _
                                    m_arTrasformList(I).arScaleMatrix)

            m_HierarchyTransform.RotationScaleOnlyChild = Matrix4.Multiply( _
                                m_HierarchyTransform.RotationScaleOnlyChild, RotationScaleMat)
        Next
        ' refresh inverse rotation scale only child
        m_HierarchyTransform.InverseRotationScaleOnlyChild.Inverse( _
                                m_HierarchyTransform.RotationScaleOnlyChild)

        ' _______________ Rotation Matrix _______________________
        ' refresh matrix rotation only object (index obj) m_ObjectTrasformIndex
        m_ObjectRotationMatrix = Build_RotationMatrix(m_arTrasformList(m_ObjectTrasformIndex), True)
        ' save value
        m_arTrasformList(m_ObjectTrasformIndex).arRotationMatrix = m_ObjectRotationMatrix

        ' update gerarchy index
        m_HierarchyTransform.Rotation.Identity()
        ' The rotation for this slot was rebuilt just above, so the full rotation product already
        ' holds the new angles and quaternion.
        For I As Integer = 0 To m_ObjectTrasformIndex
            m_HierarchyTransform.Rotation = Matrix4.Multiply( _
                    m_HierarchyTransform.Rotation, m_arTrasformList(I).arRotationMatrix)
        Next
        ' Every inverse is rebuilt from its matching product, so a new product always comes with
        ' its inverse.
        m_HierarchyTransform.InverseRotation.Inverse(m_HierarchyTransform.Rotation)

        ' update gerarchy index only child
        m_HierarchyTransform.RotationOnlyChild.Identity()
        For I As Integer = 0 To m_ObjectTrasformIndex - 1
            m_HierarchyTransform.RotationOnlyChild = Matrix4.Multiply( _
                            m_HierarchyTransform.RotationOnlyChild, m_arTrasformList(I).arRotationMatrix)
        Next
        m_HierarchyTransform.InverseRotationOnlyChild.Inverse(m_HierarchyTransform.RotationOnlyChild)


        ' ___________________________________
        ' added for modify returning trasform no veco_quaternion()
        m_HierarchyTransform.RotationNoQuaternion = Build_RotationMatrix(m_arTrasformList(m_ObjectTrasformIndex), False)
        ' ________________________________________

        ' ___________________________________
        ' added for Scan Line Collision detect
        m_HierarchyTransform.RotationScale.Identity()
        ' Rotation times scale for every slot including this one. Its inverse,
        ' InverseRotationScale, is what Transform uses to carry normals back to local space.
        For I As Integer = 0 To m_ObjectTrasformIndex
            RotationScaleMat = Matrix4.Multiply(m_arTrasformList(I).arRotationMatrix, _
                                              m_arTrasformList(I).arScaleMatrix)
            m_HierarchyTransform.RotationScale = Matrix4.Multiply( _
                    m_HierarchyTransform.RotationScale, RotationScaleMat)
        Next
        m_HierarchyTransform.InverseRotationScale.Inverse(m_HierarchyTransform.RotationScale)
        ' ________________________________________

    End Sub


    ''' <summary>
    ''' Builds one slot's object matrix as translation * rotation * quaternion * scale * extra
    ''' matrix. Angles are passed as integer hundredths. Because tpTL is ByRef, normalizing its
    ''' quaternion also normalizes the entry stored in the list.
    ''' </summary>
    Friend Function Build_TransformMatrix(ByRef tpTL As TrasformList) As Matrix4
        Dim MatrixRotation As Matrix4, _
                        MatrixrTraslage As Matrix4, Scale As Matrix4


        Scale = Matrix4.BuildByScale(tpTL.ScaleX, tpTL.ScaleY, tpTL.ScaleZ)
        MatrixrTraslage = Matrix4.BuildByTranslate( _
                            tpTL.PosX, tpTL.PosY, tpTL.PosZ)
        MatrixRotation = Matrix4.BuildByRotation(CInt(tpTL.AngX), CInt(tpTL.AngY), CInt(tpTL.AngZ))

        ' normalize the quaternion revividied.
        tpTL.Quaternion.Normalize()

        ' The quaternion matrix is kept in a field, and Build_RotationMatrix reads it.
        ' Refresh_Matrix therefore has to call this function before it rebuilds the rotation
        ' matrix.
        m_MatrixQuaternion = tpTL.Quaternion.ConvertTo_Matrix()


        ' Read right to left, the extra matrix and the scale act first and the translation last,
        ' so translation never gets scaled or rotated.
        Return MatrixrTraslage * MatrixRotation * m_MatrixQuaternion * Scale * m_MatrixTrasform
    End Function

    ''' <summary>
    ''' Rotation from the Euler angles, optionally followed by the quaternion matrix that the last
    ''' Build_TransformMatrix call left in m_MatrixQuaternion, then the extra matrix. The False form
    ''' is stored as RotationNoQuaternion.
    ''' </summary>
    Private Function Build_RotationMatrix(ByRef tpTL As TrasformList, ByVal bQuaternion As Boolean) As Matrix4
        Dim MatrixRotation As Matrix4

        MatrixRotation = Matrix4.BuildByRotation(CInt(tpTL.AngX), CInt(tpTL.AngY), CInt(tpTL.AngZ))

        If bQuaternion Then MatrixRotation *= m_MatrixQuaternion

        MatrixRotation *= m_MatrixTrasform

        Return MatrixRotation
    End Function

    ''' <summary>
    ''' Translation and scale alone, stored per slot so the hierarchy products can be formed
    ''' separately from rotation.
    ''' </summary>
    Private Function Build_ScaleMatrix(ByRef tpTL As TrasformList) As Matrix4
        Dim Scale As Matrix4

        Scale = Matrix4.BuildByScale(tpTL.ScaleX, tpTL.ScaleY, tpTL.ScaleZ)

        Return Scale
    End Function

    Friend Function Build_TraslateMatrix(ByRef tpTL As TrasformList) As Matrix4
        Dim MatrixrTraslage As Matrix4

        MatrixrTraslage = Matrix4.BuildByTranslate( _
                            tpTL.PosX, tpTL.PosY, tpTL.PosZ)

        Return MatrixrTraslage
    End Function

    ''' <summary>
    ''' Maps the shape's native box to a unit-sized box centred on zero. For example, native X from
    ''' −2 to 6 gives an extent of 8, a scale of 0.125 and a shift of −2, so x=6 maps to 0.5 and
    ''' x=−2 to −0.5. Without a shape the matrix is the identity.
    ''' </summary>
    Friend Function Build_TextureMatrix() As Matrix4
        Dim Scale As Matrix4, ScaleVector As Point3D
        Dim Traslate As Matrix4, TraslateVector As Point3D
        Dim SizeX As Single, SizeY As Single, SizeZ As Single

        ' _______________ Scale Matrix to texture_______________________
        ' construct matrix on point form
        If m_Shape Is Nothing Then
            ScaleVector = New Point3D(1, 1, 1)
        Else
            ' The Single difference is used as a condition, so the axis is scaled only when the
            ' extent is non-zero. A flat axis keeps the ScaleVector component it started with.
            If m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin Then

                ' The reciprocal of the extent makes the box exactly 1 unit long on this axis. The
                ' SizeX tests below apply the same 0.001 to 800000 limits used by the scale
                ' handler.
                ScaleVector.X = 1 / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                SizeX = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * ScaleVector.X

                If SizeX > cstMaxSize Then
                    ScaleVector.X = cstMaxSize _
                                        / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                ElseIf SizeX < cstMinSize Then
                    ScaleVector.X = cstMinSize _
                                        / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                End If
            End If

            If m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin Then

                ScaleVector.Y = 1 / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                SizeY = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * ScaleVector.Y

                If SizeY > cstMaxSize Then
                    ScaleVector.Y = cstMaxSize _
                                        / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                ElseIf SizeY < cstMinSize Then
                    ScaleVector.Y = cstMinSize _
                                        / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                End If
            End If

            If m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin Then

                ScaleVector.Z = 1 / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                SizeZ = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * ScaleVector.Z

                If SizeZ > cstMaxSize Then
                    ScaleVector.Z = cstMaxSize _
                                        / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                ElseIf SizeZ < cstMinSize Then
                    ScaleVector.Z = cstMinSize _
                                        / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                End If
            End If
        End If
        ' Built from the three per-axis factors, so a box that is long on one axis and flat on
        ' another is stretched separately on each.
        Scale = Matrix4.BuildByScale(ScaleVector.X, ScaleVector.Y, ScaleVector.Z)

        ' ____________________________________________________________
        ' ____________ modify !!!! 29/04/2005 _____________
        If m_Shape Is Nothing Then
            TraslateVector = New Point3D(0, 0, 0)
        Else
            ' The shift is minus the box centre. It is applied before the scale, so the centre of
            ' the shape lands on the texture origin.
            TraslateVector = New Point3D( _
                  -(m_Shape.BoundNative.XMin + (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) / 2), _
                  -(m_Shape.BoundNative.YMin + (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) / 2), _
                  -(m_Shape.BoundNative.ZMin + (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) / 2))
        End If
        ' ____________________________________________________________

        Traslate = Matrix4.BuildByTranslate(TraslateVector.X, TraslateVector.Y, TraslateVector.Z)

        ' With the right-hand factor applied first, points are centred and then scaled, as in the
        ' example above.
        Return (Scale * Traslate)
    End Function

    Public Function get_PerspectiveCenter() As PointF2D
        Try

            ' Requires a Transform call since the camera last changed. The local origin is carried
            ' into camera space and then projected by the camera.
            If m_objCameraRender Is Nothing Then Throw New N3DException.ScreenBufferNothingException()
            ' get perspective Center
            Dim RetP As Point3D
            RetP = m_TransformMatrix.VertexMultiply(Point3D.Zero)
            Return m_objCameraRender.Get_Perspective(RetP)


        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try

    End Function


    ''' <summary>
    ''' Transforms a local normal into camera space with the adjoint matrices and normalizes it, so
    ''' any scale in the hierarchy does not change its length.
    ''' </summary>
    Public Function Get_TransformNormal(ByVal N As Point3D) As Point3D
        Dim RetP As Point3D
        RetP = m_NormalTransformMatrix.VertexMultiply(N)
        RetP.Normalize()
        Return RetP
    End Function

    ''' <summary>
    ''' The reverse of Get_TransformNormal: a camera-space normal is carried back to local space
    ''' through the inverse rotation-scale products, then normalized.
    ''' </summary>
    Public Function Get_OriginNormal(ByVal N As Point3D) As Point3D
        Dim RetP As Point3D
        RetP = m_NormalOriginMatrix.VertexMultiply(N)
        RetP.Normalize()
        Return RetP
    End Function

    ''' <summary>
    ''' Takes a camera-space point straight into the shape's centred unit texture box, using the
    ''' product formed in Transform.
    ''' </summary>
    Public Function Get_WorldToTextureSpace(ByVal P As Point3D) As Point3D
        Return m_PointToTextureMatrix.VertexMultiply(P)
    End Function

    ''' <summary>
    ''' Takes a camera-space point back to local coordinates. This is exact only while the camera
    ''' and hierarchy are unchanged since the last Transform.
    ''' </summary>
    Friend Function Get_OriginPoint(ByVal P As Point3D) As Point3D
        Dim RetP As Point3D
        RetP = m_PointOriginMatrix.VertexMultiply(P)
        Return RetP
    End Function
#End Region

#Region "Public Function & subdure..."
    ' copy trasformation valure (ortogonal rotation) in vector witn and position 
    ' the rif param
    Public Overridable Sub CopyTransformation(ByVal objInstance As BaseInstance)


        ' Uses the same cancel event as the transform setters. If a handler cancels, nothing is
        ' copied.
        Dim bCancel As Boolean
        ' set default value of Cancel param
        bCancel = False
        RaiseEvent BeforeTransformationChange(bCancel)
        ' if value changeable
        If bCancel Then Exit Sub

        ' Position, rotation, extra matrix and quaternion are written straight to the fields, with
        ' no links, clamping or undo. Scale and size are not copied.
        With objInstance
            m_Position = .Position
            ' Rotation is returned in degrees and kept so for Rotation, undo and XML, and in
            ' hundredths in m_Rotation for the matrices.
            m_RotationAppo = .Rotation
            m_Rotation = .Rotation * 100
            m_MatrixTrasform = .MatrixTrasform
            m_Quaternion = .QuaternionTransform
            ' Father goes through its connection, so the reparenting logic in
            ' m_ConnFather_onLinked runs when the father changes.
            Father = .Father
        End With
    End Sub

#End Region

#Region "Help Method of Boundig Box..."
    ''' <summary>
    ''' Marks the bounds as computed, so Transform calls this only once. Afterwards it is called by
    ''' m_Shape_ShapeUpdated whenever the shape changes.
    ''' </summary>
    Friend Sub FinishCompute()
        m_bFinishCompute = True

        If Not m_Shape Is Nothing Then
            Call m_Shape.FinishCompute()
        End If

        Call Refresh_BoundingBox()
    End Sub

    ''' <summary>
    ''' Children are refreshed first, then this instance's box. Without a shape, m_Bound keeps
    ''' whatever it held before.
    ''' </summary>
    Friend Sub Refresh_BoundingBox()
        Dim objChild As BaseInstance
        For Each objChild In m_Children
            Call objChild.Refresh_BoundingBox()
        Next

        ' verify existence of shape
        If Not m_Shape Is Nothing Then

            ' Each native limit is multiplied by this instance's own scale. A native X range of −1
            ' to 1 with scale 3 becomes −3 to 3 before the small growth below.
            With m_Shape.BoundNative
                ' this is name space error (request solution adequate)
                m_Bound.XMin = .XMin * m_Scale.X
                m_Bound.XMax = .XMax * m_Scale.X

                m_Bound.YMin = .YMin * m_Scale.Y
                m_Bound.YMax = .YMax * m_Scale.Y

                m_Bound.ZMin = .ZMin * m_Scale.Z
                m_Bound.ZMax = .ZMax * m_Scale.Z

                ' The box is grown by IncrementPercentage with 0.005 after scaling, so the margin
                ' follows the scaled size.
                m_Bound.IncrementPercentage(0.005)
            End With

        End If

        ' The box diagonal, for example √(6²+2²+2²) ≈ 6.63 for a 6×2×2 box.
        With New Point3D(m_Bound.XMax - m_Bound.XMin, m_Bound.YMax - m_Bound.YMin, m_Bound.ZMax - m_Bound.ZMin)
            m_MaxSectionObject = .Length()
        End With
    End Sub

    ''' <summary>
    ''' Lets other classes in the assembly raise Changed without a transform refresh.
    ''' </summary>
    Friend Sub RaiseEvent_Changed()
        RaiseEvent Changed()
    End Sub


#End Region

#Region "Particular Subdure..."

    ''' <summary>
    ''' Removes this instance from the father's Children by its key, then forgets the father.
    ''' Dispose and the Father handler both use it when the link is cleared.
    ''' </summary>
    Private Sub CleanFather()
        ' remove link for shape del father if exist 

        ' remove all event dependence
        If Not m_Father Is Nothing Then
            ' Checks first, so an instance that was never added, or was already removed, does not
            ' reach Remove.
            If m_Father.Children.Contains(Me) Then m_Father.Children.Remove(Key)

            m_Father = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Entry points used inside the assembly to raise the mouse events with this instance as
    ''' sender.
    ''' </summary>
    Friend Sub Fire_MouseEnter(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseEnter(Me, e)
    End Sub
    Friend Sub Fire_MouseMove(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseMove(Me, e)
    End Sub
    Friend Sub Fire_MouseLeave(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseLeave(Me, e)
    End Sub
    Friend Sub Fire_MouseDown(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseDown(Me, e)
    End Sub
    Friend Sub Fire_MouseUp(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseUp(Me, e)
    End Sub
    Friend Sub Fire_MouseClick(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseClick(Me, e)
    End Sub
    Friend Sub Fire_MouseDoubleClick(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent MouseDoubleClick(Me, e)
    End Sub

    ''' <summary>
    ''' Unlike Selection, this raises onSelection with this instance and the real viewport
    ''' arguments.
    ''' </summary>
    Friend Sub Fire_onSelection(ByVal e As ViewPort.ViewportEventArgs)
        RaiseEvent onSelection(Me, e)
    End Sub

#End Region

#Region "Properties of N3D Connection..."
    ''' <summary>
    ''' Any change to the camera discards the cached camera, so camera-space results cannot be used
    ''' until Transform runs again.
    ''' </summary>
    Private Sub m_objCameraRender_Changed() Handles m_objCameraRender.Changed
        m_objCameraRender = Nothing
    End Sub

    <System.ComponentModel.Category("Instance")> _
    Public Overridable ReadOnly Property PositionLink() As N3DNode.N3DConnection.Point3D
        Get
            Return m_PositionLink
        End Get
    End Property


    ''' <summary>
    ''' Reads the new position from the link, limits each coordinate with NumberInRange against
    ''' 2,000,000,000, records undo around the change, then refreshes the transform and all
    ''' children.
    ''' </summary>
    Private Sub m_PositionLink_onValueChanged() Handles m_PositionLink.onValueChanged
        Dim v As Point3D, nPos As Integer
        v = m_PositionLink.GetValue


        ' The undo record is opened before m_Position is written, so it holds the previous
        ' position.
        nPos = PushActionStart(UndoAction.traslation)

        ' set Traslate move object
        m_Position.X = NumberInRange(v.X, 2000000000.0F)
        m_Position.Y = NumberInRange(v.Y, 2000000000.0F)
        m_Position.Z = NumberInRange(v.Z, 2000000000.0F)

        PushActionEnd(nPos)

        ' The refresh comes after PushActionEnd, so the undo record is closed before Changed is
        ' raised.
        Call Refresh_Trasform()

    End Sub


    <System.ComponentModel.Category("Instance")> _
    Public Overridable ReadOnly Property RotationLink() As N3DNode.N3DConnection.Point3D
        Get
            Return m_RotationLink
        End Get
    End Property

    ''' <summary>
    ''' Each angle in degrees passes through AngleInRange and is kept in m_RotationAppo. The
    ''' hundredths copy used by the matrices is derived from it.
    ''' </summary>
    Private Sub m_RotationLink_onValueChanged() Handles m_RotationLink.onValueChanged
        Dim r As Point3D, nPos As Integer
        r = m_RotationLink.GetValue

        ' One undo record covers all three axes, because the copy in hundredths is derived inside
        ' the same bracket.
        nPos = PushActionStart(UndoAction.rotation)
        ' last value scaled +2 number decimal and automatic rounding
        m_RotationAppo.X = AngleInRange(r.X)
        m_RotationAppo.Y = AngleInRange(r.Y)
        m_RotationAppo.Z = AngleInRange(r.Z)

        ' basic scale for more precision trasform item matrix
        m_Rotation = m_RotationAppo * 100
        ' Refresh_Trasform reads m_Rotation, so it has to follow the scaling by 100.
        PushActionEnd(nPos)
        Call Refresh_Trasform()

    End Sub


    <System.ComponentModel.Category("Instance")> _
    Public Overridable ReadOnly Property ScaleLink() As N3DNode.N3DConnection.Point3D
        Get
            Return m_ScaleLink
        End Get
    End Property
    ''' <summary>
    ''' Applies a new scale, then checks each axis of native extent times scale against the size
    ''' limits and recomputes the scale at the limit if it falls outside. The size link is updated
    ''' to match. Without a shape, the computed size stays at zero on every axis.
    ''' </summary>
    Private Sub m_ScaleLink_onValueChanged() Handles m_ScaleLink.onValueChanged
        Dim s As Point3D, nPos As Integer, vSize As Point3D, vAppoSize As Point3D
        s = m_ScaleLink.GetValue
        vSize = m_SizeLink.GetValue
        vAppoSize = Point3D.Zero

        ' Scale and Size share the scale undo action, so both handlers record into the same kind
        ' of entry.
        nPos = PushActionStart(UndoAction.scale)
        m_Scale = s

        ' new size object
        If m_Shape IsNot Nothing Then
            ' verify nan value
            If (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * m_Scale.X = 0 Then
                ' A zero extent or a zero scale cannot be clamped by division, so the size falls
                ' back to the bare extent and the scale is left as given.
                vAppoSize.X = m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin
            ElseIf m_Shape.BoundNative.XMax = -10000000.0F Or m_Shape.BoundNative.XMin = 10000000.0F Then
                ' These exact bound values are treated as an empty box and give a size of 0 on
                ' this axis.
                vAppoSize.X = 0
            Else
                ' Example of the clamping: an extent of 4 at scale 300000 gives 1,200,000, so the
                ' scale becomes 200000 and the size 800000. An extent of 2 at scale 0.0001 gives
                ' 0.0002, so the scale becomes 0.0005 and the size 0.001.
                vAppoSize.X = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * m_Scale.X
                If vAppoSize.X > cstMaxSize Then
                    m_Scale.X = cstMaxSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    vAppoSize.X = cstMaxSize
                ElseIf vAppoSize.X < cstMinSize Then
                    m_Scale.X = cstMinSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                    vAppoSize.X = cstMinSize
                End If
            End If

            ' The Y and Z axes follow the same three cases as X, each checked separately against
            ' the same limits.
            If (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * m_Scale.Y = 0 Then
                vAppoSize.Y = m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin
            ElseIf m_Shape.BoundNative.YMax = -10000000.0F Or m_Shape.BoundNative.YMin = 10000000.0F Then
                vAppoSize.Y = 0
            Else
                vAppoSize.Y = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * m_Scale.Y
                If vAppoSize.Y > cstMaxSize Then
                    m_Scale.Y = cstMaxSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    vAppoSize.Y = cstMaxSize
                ElseIf vAppoSize.Y < cstMinSize Then
                    m_Scale.Y = cstMinSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                    vAppoSize.Y = cstMinSize
                End If
            End If

            If (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * m_Scale.Z = 0 Then
                vAppoSize.Z = m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin
            ElseIf m_Shape.BoundNative.ZMax = -10000000.0F Or m_Shape.BoundNative.ZMin = 10000000.0F Then
                vAppoSize.Z = 0
            Else
                vAppoSize.Z = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * m_Scale.Z
                If vAppoSize.Z > cstMaxSize Then
                    m_Scale.Z = cstMaxSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    vAppoSize.Z = cstMaxSize
                ElseIf vAppoSize.Z < cstMinSize Then
                    m_Scale.Z = cstMinSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                    vAppoSize.Z = cstMinSize
                End If
            End If
        End If

        ' The size link is written, and the transform and bounds refreshed, only when the computed
        ' size differs. This is also where the size and scale handlers stop calling each other,
        ' once the two agree.
        If vSize <> vAppoSize Then
            m_SizeLink.SetValue(vAppoSize)

            Call Refresh_Trasform()
            Call Refresh_BoundingBox()
        End If
        ' The undo record closes after any nested size handler has run, so one scale change leaves
        ' one entry even if it also corrected the size.
        PushActionEnd(nPos)

    End Sub


    <System.ComponentModel.Category("Instance")> _
    Public Overridable ReadOnly Property SizeLink() As N3DNode.N3DConnection.Point3D
        Get
            Return m_SizeLink
        End Get
    End Property

    ''' <summary>
    ''' Turns a requested size into a scale per axis (size divided by native extent), clamped so the
    ''' size stays within the limits. An axis with zero extent, or any axis when there is no shape,
    ''' gets scale 1.
    ''' </summary>
    Private Sub m_SizeLink_onValueChanged() Handles m_SizeLink.onValueChanged
        Dim s As Point3D, nPos As Integer, vScale As Point3D, vAppoScale As Point3D
        s = m_SizeLink.GetValue
        vScale = m_ScaleLink.GetValue
        vAppoScale = Point3D.One

        nPos = PushActionStart(UndoAction.scale)

        ' new scale object
        If m_Shape IsNot Nothing Then
            ' Example: a size of 10 on an extent of 4 gives a scale of 2.5. A size of 2,000,000 on
            ' the same extent is reduced to 800000/4 = 200000.
            If m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin Then
                vAppoScale.X = s.X / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                Dim SizeX As Single
                SizeX = (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin) * vAppoScale.X
                If SizeX > cstMaxSize Then
                    vAppoScale.X = cstMaxSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                ElseIf SizeX < cstMinSize Then
                    vAppoScale.X = cstMinSize / (m_Shape.BoundNative.XMax - m_Shape.BoundNative.XMin)
                End If
            End If
            If m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin Then
                vAppoScale.Y = s.Y / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                Dim SizeY As Single
                SizeY = (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin) * vAppoScale.Y
                If SizeY > cstMaxSize Then
                    vAppoScale.Y = cstMaxSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                ElseIf SizeY < cstMinSize Then
                    vAppoScale.Y = cstMinSize / (m_Shape.BoundNative.YMax - m_Shape.BoundNative.YMin)
                End If
            End If

            If m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin Then
                vAppoScale.Z = s.Z / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                Dim SizeZ As Single
                SizeZ = (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin) * vAppoScale.Z
                If SizeZ > cstMaxSize Then
                    vAppoScale.Z = cstMaxSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                ElseIf SizeZ < cstMinSize Then
                    vAppoScale.Z = cstMinSize / (m_Shape.BoundNative.ZMax - m_Shape.BoundNative.ZMin)
                End If
            End If
        End If

        ' The compare is against the scale link's value, not m_Scale. Writing the link runs the
        ' scale handler, which recomputes the size; equal values end the exchange.
        If vScale <> vAppoScale Then
            m_ScaleLink.SetValue(vAppoScale)

            Call Refresh_Trasform()
            Call Refresh_BoundingBox()
        End If
        PushActionEnd(nPos)

    End Sub


    ''' <summary>
    ''' Runs when the Father connection is linked or unlinked. It leaves the old father's Children,
    ''' joins the new father's Children under this key, and rebuilds the transform list from the new
    ''' ancestry.
    ''' </summary>
    Private Sub m_ConnFather_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_ConnFather.onLinked
        Try
            Dim objFather As BaseInstance
            ' Only links on an instance connection are handled. A link to a node that is not an
            ' instance is ignored and leaves the current father in place.
            If Not TypeOf (Source) Is N3DNode.N3DConnection.BaseInstance Then Exit Sub

            objFather = Nothing
            ' get link Shape
            If Not Source.LinkedConnection Is Nothing Then

                If TypeOf (Source.LinkedConnection.Node) Is BaseInstance Then
                    objFather = CType(Source.LinkedConnection.Node, BaseInstance)
                Else
                    Exit Sub
                End If
            End If

            ' if verify objFather (new) is equal Me
            If Not objFather Is Nothing Then
                ' Linking to itself, or again to the current father, changes nothing and triggers
                ' no refresh.
                If objFather.Equals(Me) Then Exit Sub
                ' if is same verify if dependence in connections
                If objFather.Equals(m_Father) Then Exit Sub

                ' A different father is being replaced, so this instance is removed from the old
                ' father's children before m_Father is overwritten.
                If Not m_Father Is Nothing Then
                    If Not m_Father.Equals(objFather) Then
                        m_Father.Children.Remove(Me)
                    End If

                    m_Father = Nothing
                End If
            End If


            ' An unlinked connection means no father. CleanFather detaches the instance, and the
            ' refresh below rebuilds a single-slot list.
            If objFather Is Nothing Then
                Call CleanFather()
            Else
                m_Father = objFather
                ' Membership is checked first, so relinking never adds the same child twice.
                If Not m_Father.Children.Contains(Me) Then

                    If Not m_Father.Equals(Me) Then
                        ' add dependence istance with father
                        Call m_Father.Children.Add(Me, m_strKey)
                    Else
                        Throw New N3DException.Exception(New Exception("Impossible assign an Object to Its Child!"))
                    End If
                End If

            End If


            ' Runs in every case that reaches here, so the list length and index always match the
            ' new ancestry.
            Call Refresh_Trasform()


        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only a shape node or an empty link. Any other node type leaves the current shape
    ''' unchanged.
    ''' </summary>
    Private Sub m_ConnShape_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_ConnShape.onLinked
        Dim objShape As BaseShape = Nothing

        ' get Shape linked
        If Not Source.LinkedConnection Is Nothing Then

            If TypeOf (Source.LinkedConnection.Node) Is BaseShape Then
                objShape = CType(Source.LinkedConnection.Node, BaseShape)
            Else
                Exit Sub
            End If
        End If

        Call SetShapeNoConnection(objShape)
    End Sub

    ''' <summary>
    ''' Also used without a connection. The new shape registers the instance with AddInstance before
    ''' the old one is released, so the same shape passed again keeps its count of clients.
    ''' </summary>
    Protected Sub SetShapeNoConnection(ByVal value As BaseShape)

        If Not value Is Nothing Then
            ' add dependence istance in objShape
            value.AddInstance()
        End If

        ' if verify objShape (new) is equal m_Shape?
        If Not m_Shape Is Nothing Then
            ' A replaced shape is disposed only when no instance still uses it, while the
            ' precalculated data always belongs to this instance and is disposed.
            If Not m_Shape.Equals(value) Then
                ' if new shape not found ( ClientCount = 0) and disposing is nessesary 
                ' old shape for remove 
                If m_Shape.ClientCount = 0 Then m_Shape.Dispose()
                m_Shape = Nothing
                If Not m_PrecalcShape Is Nothing Then
                    m_PrecalcShape.Dispose()
                    m_PrecalcShape = Nothing
                End If
            End If
        End If

        ' With no shape, the precalculated data is cleared too, so PrecalcShape never refers to an
        ' earlier shape.
        If value Is Nothing Then
            m_Shape = Nothing
            m_PrecalcShape = Nothing
        Else
            m_Shape = value
        End If

        ' Called directly so a new shape gets its precalculated data, scale limits and bounds at
        ' once, as if it had raised ShapeUpdated.
        Call Me.m_Shape_ShapeUpdated(Me.m_Shape)

    End Sub


    ''' <summary>
    ''' Rebuilds the precalculated data for the current shape, then writes the current scale back
    ''' through its link so the size limits are checked against the new native extent. FinishCompute
    ''' then recomputes the bounds.
    ''' </summary>
    Private Sub m_Shape_ShapeUpdated(ByVal sender As Object) Handles m_Shape.ShapeUpdated
        If Not Me.m_Shape Is Nothing Then
            If Not Me.m_PrecalcShape Is Nothing Then
                Me.m_PrecalcShape.Dispose()
                Me.m_PrecalcShape = Nothing
            End If

            Me.m_PrecalcShape = m_Shape.GetPrecalcInstance(Me, m_Shape)
        End If

        ' limitation size & Bounding Box
        Me.m_ScaleLink.SetValue(Me.m_Scale)

        ' With no shape this still runs, and the bounds keep their previous values.
        Call Me.FinishCompute()
    End Sub


    ''' <summary>
    ''' Swaps the material inside one undo record. The old material forgets this instance, and the
    ''' new one registers it. A link to a node that is not a material is ignored before any undo
    ''' entry is opened.
    ''' </summary>
    Private Sub m_ConnMaterial_onLinked(ByVal Source As N3DNode.N3DConnection.BaseConnection) Handles m_ConnMaterial.onLinked
        Dim objMaterial As BaseMaterial = Nothing, nPos As Integer

        ' get link material 
        If Not Source.LinkedConnection Is Nothing Then

            If TypeOf (Source.LinkedConnection.Node) Is BaseMaterial Then
                objMaterial = CType(Source.LinkedConnection.Node, BaseMaterial)
            Else
                Exit Sub
            End If
        End If


        ' Opened before m_Material changes, so PushUndo stores the key of the previous material.
        nPos = PushActionStart(UndoAction.material)

        ' if verify objMaterial (new) is equal m_Material
        If Not m_Material Is Nothing Then
            ' Relinking the same material leaves its instance list unchanged and still records an
            ' undo entry.
            If Not m_Material.Equals(objMaterial) Then
                ' remove dependence istance to material
                m_Material.RemoveInstance(Me)

                m_Material = Nothing
            End If
        End If

        If Not objMaterial Is Nothing Then
            m_Material = objMaterial
            ' set dependence istance in objMaterial
            m_Material.AddInstance(Me)
        Else
            m_Material = Nothing
        End If

        PushActionEnd(nPos)

    End Sub

#End Region


    ''' <summary>
    ''' Passes the typed action on as a System.Enum to the base implementation. That implementation
    ''' calls PushUndo below with the same value.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements N3DUndo.IUndo(Of UndoAction).PushActionStart
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function


    ''' <summary>
    ''' Restores a recorded value through the public properties. Transform changes therefore go
    ''' through their links, limits and refresh again, and the properties open their own undo
    ''' records.
    ''' </summary>
    Friend Overrides Sub PopUndo(ByRef r_UndoValue As N3DUndo.UndoValue)
        Select Case Convert.ToInt32(r_UndoValue.ActionEnum)
            Case UndoAction.rotation
                ' The stored string is parsed back with Point3D.Parse, the reverse of the ToString
                ' used in PushUndo.
                Rotation = New Point3D().Parse(r_UndoValue.Value)
            Case UndoAction.traslation
                Position = New Point3D().Parse(r_UndoValue.Value)
            Case UndoAction.quaternion
                QuaternionTransform = New Quaternion().Parse(r_UndoValue.Value)
            Case UndoAction.scale
                Scale = New Point3D().Parse(r_UndoValue.Value)
            Case UndoAction.visible
                Visible = Boolean.Parse(r_UndoValue.Value)
            Case UndoAction.color
                Color = ColorF.Zero.Parse(r_UndoValue.Value)
            Case UndoAction.material
                ' An empty value means there was no material. Otherwise the key is looked up in
                ' the materials of Parent.Parent, and a key that is no longer there leaves the
                ' material unchanged.
                If r_UndoValue.Value = "" Then
                    Material = Nothing
                ElseIf Parent.Parent.Materials.Contains(r_UndoValue.Value) Then
                    Material = Parent.Parent.Materials.Item(r_UndoValue.Value)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Stores the current value as a string under the given action, with a readable description
    ''' built from the instance name. It is called at the start of a change, so it captures the
    ''' value being replaced.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As N3DUndo.UndoValue
        Dim ItemUV As New N3DUndo.UndoValue(GetType(UndoAction), v_UndoAction)
        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.rotation
                ItemUV.Value = Rotation.ToString
                ItemUV.Description = "Rotation '" & m_Name & "'"
            Case UndoAction.traslation
                ItemUV.Value = Position.ToString
                ItemUV.Description = "Traslation '" & m_Name & "'"
            Case UndoAction.quaternion
                ItemUV.Value = QuaternionTransform.ToString
                ItemUV.Description = "Changing Quaternion '" & m_Name & "'"
            Case UndoAction.scale
                ItemUV.Value = Scale.ToString
                ItemUV.Description = "Scaling '" & m_Name & "'"
            Case UndoAction.visible
                ' Written in lower case with the English culture. Boolean.Parse in PopUndo reads
                ' it back whatever the machine's culture is.
                ItemUV.Value = Visible.ToString(g_EngCultureInfo).ToLower
                If m_bVisible Then
                    ItemUV.Description = "Visible '" & m_Name & "'"
                Else
                    ItemUV.Description = "Hide '" & m_Name & "'"
                End If
            Case UndoAction.color
                ItemUV.Value = Color.ToString
                ItemUV.Description = "Changing color '" & m_Name & "'"
            Case UndoAction.material

                If Not m_Material Is Nothing Then
                    ' Materials are recorded by key, and PopUndo uses the same key to find them
                    ' again.
                    ItemUV.Value = m_Material.Key
                Else
                    ItemUV.Value = ""
                End If
                ItemUV.Description = "Set material of '" & m_Name & "'"

        End Select

        Return ItemUV

    End Function

    ''' <summary>
    ''' The top-level file schema for saving an instance on its own. It has one inner schema.
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
        Dim MainSchemaTyp As New N3DXML.N3DSchemaType("N3Dv1.N3DXML.Instance", "Schemas/N3Dv1.N3DXML.Instance.xsd", Nothing, 1, "")
        MainSchemaTyp.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        With MainSchemaTyp.InnerSchemas
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DXML", "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1, ""))
        End With
        Return New N3DXML.N3DFileType(MainSchemaTyp, "N3Dv1.N3DInstance.BaseInstance")
    End Function

    ''' <summary>
    ''' Registers two reader schemas under the same class name, version 2 and then version 1, both
    ''' with the ins prefix. Version 2 lists the node and connection schemas as well.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim CuSche As N3DXML.N3DSchemaType
        CuSche = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, 2, "ins")
        CuSche.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        With CuSche.InnerSchemas
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1, ""))
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1, ""))
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
        End With
        Schemas.Add(CuSche)

        CuSche = New N3DXML.N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1, "ins")
        CuSche.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
        With CuSche.InnerSchemas
            .Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        End With
        Schemas.Add(CuSche)
    End Sub

    ''' <summary>
    ''' Instances are keyed by hash code, so an instance already in the collection is skipped. This
    ''' keeps the walk through the subtree from visiting any instance twice.
    ''' </summary>
    Public Overrides Sub GetClasses(ByVal v_colClass As Microsoft.VisualBasic.Collection)
        If v_colClass.Contains(CStr(Me.GetHashCode)) Then Return
        MyBase.GetClasses(v_colClass)
        Dim ObjChild As BaseInstance
        For Each ObjChild In m_Children
            ObjChild.GetClasses(v_colClass)
        Next
    End Sub

    ''' <summary>
    ''' The base call always passes False, so this instance is listed whatever bJumpItSelf says. The
    ''' children are then walked with the default argument.
    ''' </summary>
    Friend Overrides Sub GetNodes(ByVal NodeList As Microsoft.VisualBasic.Collection, Optional ByVal bJumpItSelf As Boolean = False)
        If NodeList.Contains(CStr(Me.GetHashCode)) Then Return
        MyBase.GetNodes(NodeList, False)
        Dim ObjChild As BaseInstance
        For Each ObjChild In m_Children
            ObjChild.GetNodes(NodeList)
        Next
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, _
                                             ByVal v_MainElementPrefix As String, _
                                             ByVal v_MainElementNS As String, _
                                             ByVal v_XSITypeValue As String, _
                                             ByVal v_XSITypePrefix As String, _
                                             ByVal v_MainElementWriteClass As Boolean)
        ' A caller that gives a namespace keeps its own tag. Otherwise the instance is written as
        ' a node element with the nt:n3dinstance type.
        If v_MainElementNS <> "" Then
            MyBase.SetWriterMainTag(v_MainElementTag, _
                                     v_MainElementPrefix, _
                                     v_MainElementNS, _
                                     v_XSITypeValue, _
                                     v_XSITypePrefix, _
                                     v_MainElementWriteClass)
        Else
            MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dinstance", "nt", True)
        End If
    End Sub

    ''' <summary>
    ''' Base attributes first, then the instance's own values in their string forms.
    ''' </summary>
    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)
        Attributes.Add(New N3DXML.N3DXMLAttribute("name", m_Name))
        Attributes.Add(New N3DXML.N3DXMLAttribute("color", m_Color.ToString))
        Attributes.Add(New N3DXML.N3DXMLAttribute("position", m_Position.ToString))
        ' Rotation is saved in degrees from m_RotationAppo, not in the hundredths used for the
        ' matrices.
        Attributes.Add(New N3DXML.N3DXMLAttribute("rotation", m_RotationAppo.ToString))
        Attributes.Add(New N3DXML.N3DXMLAttribute("scale", m_Scale.ToString))
        ' Lower case with the English culture, as in PushUndo, so Boolean.Parse reads it back on
        ' load.
        Attributes.Add(New N3DXML.N3DXMLAttribute("visible", m_bVisible.ToString(g_EngCultureInfo).ToLower))
    End Sub

    ''' <summary>
    ''' Loads through the base class and casts the result to BaseInstance.
    ''' </summary>
    Public Overloads Function Load(ByVal v_FileName As String) As BaseInstance
        Return CType(MyBase.Load(v_FileName, True), BaseInstance)
    End Function

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        ' Files of version 1 or lower were written with the n3dinstance element, so that name is
        ' forced when reading them.
        If m_FileVersion <= 1 Then
            MyBase.SetReaderMainTag("n3dinstance")
        Else
            MyBase.SetReaderMainTag(v_MainElementTag)
        End If
    End Sub

    ''' <summary>
    ''' Reads the instance's own attributes and then the base ones. Position, rotation and scale go
    ''' through their properties so links, limits, undo and refresh apply. Color and visibility are
    ''' written to the fields directly.
    ''' </summary>
    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        Dim v_Att As String

        ' The second argument is True here and False for the other attributes.
        v_Att = Attributes.Read("name", True)
        If v_Att IsNot Nothing Then m_Name = v_Att

        If Not Attributes.Contains("color") Then
            v_Att = Attributes.Read("color", False)
            If v_Att IsNot Nothing Then m_Color = m_Color.Parse(v_Att)
        End If
        If Not Attributes.Contains("position") Then
            v_Att = Attributes.Read("position", False)
            ' Going through the Position property raises BeforeTransformationChange, so a handler
            ' can cancel a loaded value.
            If v_Att IsNot Nothing Then Position = m_Position.Parse(v_Att)
        End If
        If Not Attributes.Contains("rotation") Then
            v_Att = Attributes.Read("rotation", False)
            ' m_Rotation is used only as the parser here. The parsed value goes to the Rotation
            ' property in degrees, matching what WriteAttributes saves.
            If v_Att IsNot Nothing Then Rotation = m_Rotation.Parse(v_Att)
        End If
        If Not Attributes.Contains("scale") Then
            v_Att = Attributes.Read("scale", False)
            If v_Att IsNot Nothing Then Scale = m_Scale.Parse(v_Att)
        End If
        If Not Attributes.Contains("visible") Then
            v_Att = Attributes.Read("visible", False)
            ' Written straight to the field, so loading visibility records no undo entry.
            If v_Att IsNot Nothing Then m_bVisible = Boolean.Parse(v_Att)
        End If

        ' The base attributes are read last, after the instance's own values are in place.
        MyBase.ReadAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' The numbers are the action codes stored in undo records. PopUndo converts the stored enum
    ''' with Convert.ToInt32 and matches it against these values.
    ''' </summary>
    Public Enum UndoAction As Integer
        rotation = 1
        traslation = 2
        quaternion = 3
        scale = 4
        visible = 5
        color = 6
        material = 7
    End Enum

End Class

End Namespace
