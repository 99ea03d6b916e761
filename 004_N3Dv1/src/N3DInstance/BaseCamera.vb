Imports N3Dv1.N3DException
Imports N3Dv1.N3DShape
Imports N3Dv1.N3DCollection
Imports N3Dv1.N3DMaterial
Imports N3Dv1.N3DUndo
Imports N3Dv1.N3DXML

Namespace N3DInstance

''' <summary>
''' BaseCamera is a root class of the class Camera.
'''  The base camera has all functions to calcute the projection matrix, etc...
''' </summary>
''' <remarks></remarks>
<FileSchema("N3Dv1.N3DXML.Camera")>
Partial Public MustInherit Class BaseCamera
    Inherits BaseInstance
    Implements IUndo(Of BaseCamera.UndoAction)

#Region "UndoAction"

    ''' <summary>
    ''' Only zoom is handled in this class: PushUndo and PopUndo pass every other value on to the
    ''' base class. Zoom is given 100 so it stays apart from the low values.
    ''' </summary>
    Public Enum UndoAction
        rotation = 1
        traslation = 2
        quaternion = 3
        scale = 4
        visible = 5
        color = 6

        ''' <summary>
        ''' Changing property 'Zoom'
        ''' </summary>
        ''' <remarks></remarks>
        zoom = 100
    End Enum

#End Region

    '=================================    
    '  VARIABILI PROTETTE
    ' ================================
    Protected m_Zoom As Single ' Single: Valore di Zoom
    ''' <summary>
    ''' Rebuilt as a whole by Refresh_CameraMatrix on every Refresh_Trasform.
    ''' ScreenPointToObjectSpace reads its Transform and InverseRotation, so it is only current
    ''' after a refresh.
    ''' </summary>
    Protected m_CameraTransform As typeTransform
    ''' <summary>
    ''' Rebuilt whenever Zoom is set and by RefreshProjectionMatrix. ScreenTo3D and
    ''' ScreenPointToObjectSpace invert it on every call.
    ''' </summary>
    Protected m_ProjectionMatrix As Matrix4
    Protected m_HideBehindShapes As Boolean
    Private m_Exposure As Single
    Private m_Gamma As Single

    Protected m_HalfScreen As Point2D
    Protected m_ScreenSize As Point2D
    Private m_ViewPort As ViewPort

    ''' <summary>
    ''' Only the Zoom setter applies this range, keeping zoom strictly between 0 and 180. For
    ''' example, a light with SpotConeAngle 100 gives 200, which is stored as 179.9999.
    ''' </summary>
    Private Const cstMinZoom As Single = 0.000001
    Private Const cstMaxZoom As Single = 179.9999

#Region "Function abstract"

    ''' <summary>
    ''' Return a projectionmatrix
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend MustOverride Function CreateProjectionMatrix() As Matrix4


    ''' <summary>
    ''' Called once per vertex by Get_CameraPerspective.
    ''' </summary>
    Friend MustOverride Function Get_Perspective(ByVal P As Point3D) As PointF2D

    ''' <summary>
    ''' Perspective ray
    ''' when p2d.x = halfScreen.x And p2d.y = halfscreen.y then the ray the center of camera
    ''' </summary>
    ''' <param name="SX"></param>
    ''' <param name="SY"></param>
    ''' <param name="D"></param>
    ''' <param name="O"></param>
    ''' <remarks></remarks>
    ''' 

    'Screen to 3D: Deprojects a 2D point back into 3D
    Friend MustOverride Sub RT_GetPerspectiveRay(ByVal SX As Single, ByVal SY As Single, ByRef D As Point3D, ByRef O As Point3D)

#End Region

    Sub New()
        MyBase.New()

        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' A 45 degree view that hides what lies behind it, with neutral exposure and gamma. The camera
    ''' glyph is its shape, drawn in wireframe only.
    ''' </summary>
    Private Sub Initialize()
        m_Name = "Camera"
        m_Zoom = 45.0F
        m_HideBehindShapes = True
        m_Exposure = 0.0F
        m_Gamma = 1.0F
        m_CanRenderScanline = False
        SetShapeNoConnection(New N3DShape.Camera)
        m_ProjectionMatrix = Me.CreateProjectionMatrix()
    End Sub

    ''' <summary>
    ''' Sets the screen the camera projects on and rebuilds the projection for it.
    ''' </summary>
    Friend Sub RefreshProjectionMatrix(ByVal v_ScreenSize As Point2D)
        m_ScreenSize = v_ScreenSize
        m_HalfScreen = New Point2D(v_ScreenSize.X \ 2, v_ScreenSize.Y \ 2)
        m_ProjectionMatrix = Me.CreateProjectionMatrix()
    End Sub

    ''' <summary>
    ''' The base state is cleared first, then Initialize restores the camera defaults. Any failure
    ''' is rethrown wrapped in N3DException.Exception.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize()

        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)

        End Try
    End Sub

    <System.ComponentModel.Category("Camera")> _
    Public Property Zoom() As Single
        Get
            Return m_Zoom
        End Get
        Set(ByVal Value As Single)
            Dim idAction As Integer

            ' The action is opened before m_Zoom changes, because PushUndo for zoom reads the
            ' current Zoom as the value to restore.
            idAction = PushActionStart(UndoAction.zoom)
            m_Zoom = modCommons.Clamp(Value, cstMinZoom, cstMaxZoom)
            ' The projection depends on the zoom. It is rebuilt before Changed is raised, so
            ' listeners see a matching matrix.
            m_ProjectionMatrix = Me.CreateProjectionMatrix()
            RaiseEvent_Changed()
            PushActionEnd(idAction)
        End Set
    End Property

    ''' <summary>
    ''' Matrix di proiezione 3D
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(False)> _
    Public Property ProjectionMatrix() As Matrix4
        Get
            Return m_ProjectionMatrix
        End Get
        Set(ByVal Value As Matrix4)
            m_ProjectionMatrix = Value
        End Set
    End Property

    ''' <summary>
    ''' Nasconde gli oggetti che si trovano dietro le Shape.
    ''' Example: white shape, Cube that is hidden behind shape.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    <System.ComponentModel.Category("Camera")> _
    Public Property HideBehindShapes() As Boolean
        Get
            Return m_HideBehindShapes
        End Get
        Set(ByVal Value As Boolean)
            m_HideBehindShapes = Value
        End Set
    End Property

    ''' <summary>
    ''' The viewport that last took this camera: the screen the camera draws on.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property ViewPort() As ViewPort
        Get
            Return m_ViewPort
        End Get
        Friend Set(ByVal Value As ViewPort)
            m_ViewPort = Value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property CameraTransform() As typeTransform
        Get
            Return m_CameraTransform
        End Get
    End Property

    ''' <summary>
    ''' Esposizione di esempio l'Uno*2 oppure Uno/4
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("Camera")> _
    Public Property Exposure() As Single
        Get
            Return m_Exposure
        End Get
        Set(ByVal Value As Single)
            m_Exposure = Value
        End Set
    End Property

    ''' <summary>
    ''' Gamma of camera
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Category("Camera")> _
    Public Property Gamma() As Single
        Get
            Return m_Gamma
        End Get
        Set(ByVal Value As Single)
            m_Gamma = Value
        End Set
    End Property


    ''' <summary>
    ''' Copy transformations of the objInstance passed in parameter to this instance.
    ''' Copy the Zoom if the objInstance is a light
    ''' solidamente la telecamera un (x, y, z o r h v) ben definiti 
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <remarks></remarks>
    Public Overrides Sub CopyTransformation(ByVal objInstance As BaseInstance)
        ' The spot cone angle is doubled: SpotConeAngle 30 gives Zoom 60. Going through the Zoom
        ' setter clamps the value, rebuilds the projection and records an undo action. This
        ' happens before the base copy.
        If TypeOf objInstance Is Light Then
            Zoom = CType(objInstance, Light).SpotConeAngle * 2.0F
        End If

        ' Copy method
        MyBase.CopyTransformation(objInstance)
    End Sub

    ''' <summary>
    ''' Deproject a 2D point into a 3D WorldSpace point
    ''' </summary>
    ''' <param name="p2d"></param>
    ''' <param name="ZDepth"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ScreenTo3D(ByVal p2d As Point2D, ByVal ZDepth As Single) As Point3D
        Dim iMatrix As Matrix4
        Dim pzDepth As Point3D
        Dim pResult As Point3D
        Dim vW As Single

        ' The depth is negated for the projection and negated back on the result, so the returned
        ' Z equals the ZDepth passed in. For example, ZDepth 10 is projected at z = -10 and
        ' returned as Z = 10.
        ZDepth = -ZDepth

        'Determines an XYZ point coordinates based on the parameter X and Y
        pzDepth = New Point3D(0.0F, 0.0F, ZDepth)
        ' Only W of the projected depth point is used. It scales the screen X and Y below so the
        ' inverse projection works on homogeneous coordinates.
        GetProjectionW(pzDepth, vW)

        iMatrix = Matrix4.GetDefault
        iMatrix.Inverse(m_ProjectionMatrix)

        ' Trasform
        pResult = New Point3D(p2d.X * vW, p2d.Y * vW, 0.0F)
        pResult = iMatrix.VertexMultiply(pResult)

        pResult.Z = -ZDepth

        Return pResult
    End Function

    ''' <summary>
    ''' Projects a point with the projection matrix and returns its W value
    ''' </summary>
    ''' <param name="P"></param>
    ''' <param name="W"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetProjectionW(ByVal P As Point3D, ByRef W As Single) As PointF2D
        Return m_ProjectionMatrix.VertexMultiplyW2D(P, W)
    End Function

    ''' <summary>
    ''' Converts a screen point into a direction in the space of the objInstance
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <param name="ScreenPoint"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ScreenPointToObjectSpace(ByVal objInstance As BaseInstance, ByVal ScreenPoint As Point2D) As Point3D
        Dim iMatrix As Matrix4
        Dim p2d As PointF2D
        Dim pPosition As Point3D = objInstance.Position
        Dim pDirection As Point3D
        Dim pOrigin As Point3D
        Dim pScreen As Point3D
        Dim pZero As Point3D
        Dim vW As Single

        ' The object position is taken through its hierarchy into world space and then into camera
        ' space. The W it gets from the projection is the W at the object's depth.
        pPosition = objInstance.HierarchyTransform.TransformOnlyChild.VertexMultiply(pPosition)
        pPosition = m_CameraTransform.Transform.VertexMultiply(pPosition)
        p2d = GetProjectionW(pPosition, vW)

        iMatrix = Matrix4.GetDefault
        iMatrix.Inverse(m_ProjectionMatrix)

        ' Both the screen point and the origin are scaled by the same W. Subtracting them cancels
        ' the translation part of the inverse projection and leaves only a direction.
        pScreen = New Point3D(ScreenPoint.X * vW, ScreenPoint.Y * vW, vW)
        pDirection = iMatrix.VertexMultiply(pScreen)

        pZero = New Point3D(0.0F, 0.0F, vW)
        pOrigin = iMatrix.VertexMultiply(pZero)

        pDirection -= pOrigin
        ' The direction is taken back through the camera rotation and then through the object's
        ' hierarchy rotation and scale, giving it in object space.
        pDirection = m_CameraTransform.InverseRotation.VertexMultiply(pDirection)
        pDirection = objInstance.HierarchyTransform.InverseRotationScaleOnlyChild.VertexMultiply(pDirection)

        ' The negation makes the result the origin minus the screen point.
        Return -pDirection
    End Function

#Region "Hit test"


    ''' <summary>
    ''' Hit test della telecamera verso le Instance.
    ''' The X and Y are the position of the mouse on ScreenSpace.
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <returns>
    ''' The method return a ArrayList that contains the Instances hittested.
    ''' The ArrayList ordered by distance where the first element is the nearest instance. 
    ''' </returns>
    ''' <remarks> 
    ''' </remarks>
    'hitTest: Returns the object that intersected the specific point on the screen
    Public Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByVal ScreenSize As Point2D) As ArrayList
        Dim arHitTest As New ArrayList

        Try
            ' The camera must belong to a scene. The instances searched are those of
            ' Parent.Parent.AllInstances.
            If Me.Parent Is Nothing Then
                Throw New CameraNotInSceneException
            End If
            ' Shape hit tests use this camera, so the projection is refreshed for the given screen
            ' size first.
            Me.RefreshProjectionMatrix(ScreenSize)

            arHitTest.AddRange(Me.HitTest_Instances(X, Y, Me.Parent.Parent.AllInstances))

            ' With no hits the bounds are 0 To -1, so the array is empty and both sorts do
            ' nothing.
            Dim arDistance(arHitTest.Count - 1) As Single

            'Put the instances in reverse ZOrder
            Dim arObj As Array = arHitTest.ToArray
            Dim InstanceHitted As InstanceHitted
            Dim idx As Integer = -1
            For Each InstanceHitted In arHitTest
                idx += 1
                ' The distance is the nearest camera Z of the hit, negative and growing toward the
                ' camera, so it is negated to sort the nearest first.
                arDistance(idx) = -InstanceHitted.Distance
            Next

            ' The first key is distance, nearest first.
            Array.Sort(arDistance, arObj)

            idx = -1
            For Each InstanceHitted In arObj
                idx += 1

                ' The second key is the negated ZOrder, so a higher ZOrder sorts first: ZOrder 5
                ' and 2 become -5 and -2, and the ZOrder 5 hit leads.
                arDistance(idx) = -InstanceHitted.ZOrder
            Next
            Array.Sort(arDistance, arObj)

            ' The same ArrayList instance is emptied and refilled in sorted order.
            arHitTest.RemoveRange(0, arHitTest.Count)
            arHitTest.AddRange(arObj)

            Return arHitTest

        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    ''' <summary>
    ''' HitTest of istances
    ''' </summary>
    ''' <param name="X"></param>
    ''' <param name="Y"></param>
    ''' <param name="objInstances"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function HitTest_Instances(ByVal X As Integer, ByVal Y As Integer, ByRef objInstances As BaseInstances) As ArrayList
        Dim arHitTest As New ArrayList
        Dim iHitTest As Single
        Dim objInstance As BaseInstance

        For Each objInstance In objInstances
            ' Esce se l'Instance è la telecamera
            'Migliorabile e funzionante quando
            'il campo è diverso da Nothing che vuol dire che
            'la telecamera è stata cancellata dalla Scene graph
            If objInstance.Equals(Me) Then
                Continue For
            End If

            ' Hit Test
            If Not objInstance.Shape Is Nothing AndAlso objInstance.Visible AndAlso objInstance.CanFireEventsMouse Then
                iHitTest = objInstance.Shape.HitTest(X, Y, objInstance, Me)
                ' A result at or below -2147483647 counts as a miss. Any greater value is kept as
                ' the hit distance.
                If iHitTest > -2147483647 Then
                    arHitTest.Add(New InstanceHitted(iHitTest, objInstance.ZOrder, objInstance))
                End If
            End If
        Next

        Return arHitTest
    End Function

#End Region

    ''' <summary>
    ''' Return Point3D of V
    ''' </summary>
    ''' <param name="arVertices"></param>
    ''' <param name="arListPoint2D"></param>
    ''' <remarks></remarks>
    Friend Sub Get_CameraPerspective(ByRef arVertices() As Point3D, ByRef arListPoint2D() As PointF2D)
        ' An empty vertex array exits at once. Otherwise arListPoint2D must be at least as long as
        ' arVertices, since both use the same index.
        Dim f As Integer = arVertices.Length - 1

        If f < 0 Then
            'Nothing 2D point
            Exit Sub
        End If

        Dim i As Integer
        For i = 0 To f
            arListPoint2D(i) = Me.Get_Perspective(arVertices(i))
        Next
    End Sub

    Public Overrides Sub Refresh_Trasform(Optional ByRef v_arTrasformList() As TrasformList = Nothing)
        ' Base transforms are refreshed first, because the camera matrix is built from the
        ' transform list they produce.
        MyBase.Refresh_Trasform(v_arTrasformList)

        Me.Refresh_CameraMatrix()
    End Sub

    Private Sub Refresh_CameraMatrix()
        Dim HierarchyTransform As typeTransform = typeTransform.GetDefault
        ' Recupera la Lista delle Trasformazuib
        Dim arTrasformList As TrasformList() = Me.Get_TrasformItem
        Dim iTransformCamera As Matrix4 = Me.Build_CameraTransformMatrix

        ' TRASLAZIONE

        ' HIERARCHY TRANSFORM

        ' Somma le Instances appartenenti alla gerarchia(Propagazione)
        ' Esclude l'ultima Instance. Essa viene presa in considerazione 
        ' nella sommatoria della catena nella Matrice locale(Transform e Scale)

        ' Matrice di traslazione della Instance
        ' ******************************************
        HierarchyTransform.Transform.Identity() 'La Transform locale(senza la propagazione) viene laggiunta in Add_Matrix
        ' The upper bound Length - 2 leaves out the last list entry. With 3 entries only indices 0
        ' and 1 are multiplied. With 0 or 1 entries the loop does not run and the matrix stays
        ' identity.
        For i As Integer = 0 To arTrasformList.Length - 1 - 1
            HierarchyTransform.Transform = Matrix4.Multiply(HierarchyTransform.Transform, arTrasformList(i).arMatrix)
        Next
        ' Each inverse is recomputed right after its matrix changes, so the Inverse fields always
        ' match.
        HierarchyTransform.InverseTransform.Inverse(HierarchyTransform.Transform)


        ' Somma della traslazione della Telecamera alla traslazione delle instances.
        HierarchyTransform.Transform = Matrix4.Multiply(iTransformCamera, HierarchyTransform.InverseTransform)

        ' SCALE
        ' ******************************************
        HierarchyTransform.Scale.Identity() 'Lo Scale locale(senza la propagazione) viene laggiunta in Add_Matrix
        For i As Integer = 0 To arTrasformList.Length - 1 - 1
            HierarchyTransform.Scale = Matrix4.Multiply(HierarchyTransform.Scale, arTrasformList(i).arScaleMatrix)
        Next
        HierarchyTransform.InverseScale.Inverse(HierarchyTransform.Scale)

        ' Propagazione dello Scale alla traslazione.
        HierarchyTransform.Transform = Matrix4.Multiply(HierarchyTransform.Scale, HierarchyTransform.Transform)
        HierarchyTransform.InverseTransform.Inverse(HierarchyTransform.Transform)

        ' ROTATION
        ' ******************************************

        ' Somma della Rotation delle instances alla Rotation della Camera.
        iTransformCamera = Me.BuildCameraRotation

        ' Somma delle Rotation nella catena dei Frames gerarchici escludendo l'ultimo oggetto
        ' Le Instance si propagheranno la sua rotazione sui Frames gerarchici successivi
        HierarchyTransform.Rotation.Identity() 'La Rotation locale(senza la propagazione) viene laggiunta in Add_Matrix
        ' The bound is the same as in the translation and scale loops, so the last entry is left
        ' out here too.
        For i As Integer = 0 To arTrasformList.Length - 1 - 1
            HierarchyTransform.Rotation = Matrix4.Multiply(HierarchyTransform.Rotation, arTrasformList(i).arRotationMatrix)
        Next

        ' Inverse of Rotation
        HierarchyTransform.InverseRotation.Inverse(HierarchyTransform.Rotation)

        ' Somma dell'Inverse Rotation gerarchica alla Rotation della Camera.
        ' Il risultato della Rotation Frame + iTransformCamera = Rotation locale 
        HierarchyTransform.Rotation = Matrix4.Multiply(iTransformCamera, HierarchyTransform.InverseRotation)
        ' The inverse is taken from the final rotation, which already includes the camera
        ' rotation.
        HierarchyTransform.InverseRotation.Inverse(HierarchyTransform.Rotation)

        ' Set HierarchyTransform
        m_CameraTransform = HierarchyTransform
    End Sub

    ''' <summary>
    ''' Build the Inverse Camera
    ''' Le coordinate del mondo passate attraverso la funzione VertexMultiply
    ''' si trasformano in coordinate camera.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function Build_CameraTransformMatrix() As N3Dv1.Matrix4
        ' Builds the inverse camera: world points multiplied by the result end up in camera space.
        ' Matrix products do not commute, so the order of the factors below must be kept.
        Dim iResult As N3Dv1.Matrix4 = N3Dv1.Matrix4.GetDefault
        Dim RotationMatrix As N3Dv1.Matrix4
        Dim TranslationMatrix As N3Dv1.Matrix4

        ' Matrice Traslazione Centro Telecamera
        TranslationMatrix = _
             N3Dv1.Matrix4.BuildByTranslate(-Me.m_Position.X, -Me.m_Position.Y, -Me.m_Position.Z)

        ' x, y, z 
        RotationMatrix = _
            N3Dv1.Matrix4.BuildByCameraRotation(36000 - CType(Me.m_Rotation.X, Integer), _
            36000 - CType(Me.m_Rotation.Y, Integer), _
            36000 - CType(Me.m_Rotation.Z, Integer))

        ' Quaternions
        ' Qx, Qy, Qz, Qd
        Me.m_Quaternion.Normalize()
        ' Normalize changes m_Quaternion in place, and m_MatrixQuaternion is left holding the
        ' inverted matrix after this call.
        Me.m_MatrixQuaternion = Me.m_Quaternion.ConvertTo_Matrix
        Me.m_MatrixQuaternion.Inverse(Me.m_MatrixQuaternion)

        ' Matrice di Traslazione
        ' Matrice di Rotazione
        ' Matrice dei Quaternioni
        iResult = Me.m_MatrixTrasform * Me.m_MatrixQuaternion * RotationMatrix * TranslationMatrix

        Return iResult
    End Function


    ''' <summary>
    ''' Build Rotation Matrix(x, y, z) of the camera to use it to multiply the others matrices
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BuildCameraRotation() As N3Dv1.Matrix4
        ' Uses the same angle mapping as Build_CameraTransformMatrix. The two must be changed
        ' together.
        Dim RotationMatrix As N3Dv1.Matrix4

        ' x, y, z 
        RotationMatrix = _
            N3Dv1.Matrix4.BuildByCameraRotation(36000 - CType(Me.m_Rotation.X, Integer), _
            36000 - CType(Me.m_Rotation.Y, Integer), _
            36000 - CType(Me.m_Rotation.Z, Integer))

        Return RotationMatrix
    End Function

#Region "Method undo/redo"

    Private Property Material() As N3Dv1.N3DMaterial.BaseMaterial
        Set(ByVal Value As N3Dv1.N3DMaterial.BaseMaterial)
            Me.m_Material = Value
        End Set
        Get
            Return Me.m_Material
        End Get
    End Property

    ''' <summary>
    ''' Shadows the base method only to take the camera's UndoAction type.
    ''' </summary>
    Public Shadows Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
        Return MyBase.PushActionStart(v_UndoAction)
    End Function

    ''' <summary>
    ''' POP of undo value 
    ''' </summary>
    ''' <param name="r_UndoValue"></param>
    ''' <remarks></remarks>
    Friend Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)

        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.zoom
                ' Parsed with g_EngCultureInfo, the culture PushUndo writes with. Going through
                ' the Zoom setter clamps the value and rebuilds the projection.
                Me.Zoom = Single.Parse(r_UndoValue.Value, g_EngCultureInfo)

            Case Else
                MyBase.PopUndo(r_UndoValue)

        End Select
    End Sub

    'PushUndo: salva nell'array le istruzioni "undo" che permettono di
    ' ripristinare la situazione precednete ad un'azione
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        Dim iResult As UndoValue

        iResult = New UndoValue(GetType(UndoAction), v_UndoAction)

        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.zoom
                ' A fixed culture keeps the decimal separator the same whatever the user's locale.
                iResult.Value = Me.Zoom.ToString(g_EngCultureInfo)
                iResult.Description = "Changing zoom '" & m_Name & "'"

            Case Else
                Return MyBase.PushUndo(v_UndoAction)

        End Select

        Return iResult
    End Function

#End Region

    Public Overrides Function SetFileTypeSchema() As N3DFileType
        Dim iType As N3DSchemaType
        Dim iFileType As N3DFileType

        iType = New N3DSchemaType("N3Dv1.N3DXML.Camera", _
                                "Schemas/N3Dv1.N3DXML.Camera.xsd", Nothing, 1.0F, "")
        iType.InnerSchemas = New List(Of N3DSchemaType)
        iType.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DXML", _
                                "Schemas/N3Dv1.N3DXML.xsd", Nothing, 1.0F, ""))
        iFileType = New N3DFileType(iType, "N3Dv1.N3DInstance.BaseCamera")

        Return iFileType
    End Function

    ''' <summary>
    ''' Versions are listed newest first. Each entry builds its own full inner schema list, so a new
    ''' version must list all of its inner schemas again. Version 1.0 has only the element and
    ''' BaseInstance v1.0 schemas.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim v_Schema As N3DSchemaType

        ' Version 2.2
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", _
                                     "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.2.xsd", Nothing, _
                                     2.2F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                                    "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                                    "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, _
                                                    2.0F, "ins"))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                    "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                    "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))

        Schemas.Add(v_Schema)


        ' Verion 2.1 (Add inner schema BaseInstance.v2.0.xsd).
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", _
                                     "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.1.xsd", Nothing, _
                                     2.1F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                                    "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                                    "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, _
                                                    2.0F, "ins"))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                    "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                    "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))

        Schemas.Add(v_Schema)


        ' Version 2.0 (Add inner schema BaseInstance.v2.0.xsd).
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", _
                                     "Schemas/N3Dv1.N3DInstance.BaseCamera.v2.0.xsd", Nothing, _
                                     2.0F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                                    "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                                    "Schemas/N3Dv1.N3DInstance.BaseInstance.v2.0.xsd", Nothing, _
                                                    2.0F, "ins"))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                                    "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Instance", _
                                                    "Schemas/N3Dv1.N3DNode.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                                "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", _
                                                "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                                "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))

        Schemas.Add(v_Schema)


        ' Version 1.0.
        v_Schema = New N3DSchemaType("N3Dv1.N3DInstance.BaseCamera", _
                                               "Schemas/N3Dv1.N3DInstance.BaseCamera.v1.0.xsd", Nothing, 1.0F, "")

        v_Schema.InnerSchemas = New List(Of N3DSchemaType)
        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", _
                                              "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))

        v_Schema.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DInstance.BaseInstance", _
                                              "Schemas/N3Dv1.N3DInstance.BaseInstance.v1.0.xsd", Nothing, 1.0F, "ins"))

        Schemas.Add(v_Schema)

    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)

        ' All three values use g_EngCultureInfo so files read the same under any locale.
        Attributes.Add(New N3DXMLAttribute("zoom", m_Zoom.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("exposure", m_Exposure.ToString(g_EngCultureInfo)))
        Attributes.Add(New N3DXMLAttribute("gamma", m_Gamma.ToString(g_EngCultureInfo)))

    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        If Not Attributes.Contains("zoom") Then
            ' The value is written straight to m_Zoom, not through Zoom. No undo action is pushed,
            ' the range is not applied and the projection is not rebuilt here.
            m_Zoom = Single.Parse(Attributes.Read("zoom", True), g_EngCultureInfo)
        End If

        ' Exposure is read only for version 2.1 and up, and gamma only for 2.2 and up. For older
        ' files these fields keep their current values.
        If Me.GetVersion >= 2.1F AndAlso _
            Not Attributes.Contains("exposure") Then
            m_Exposure = Single.Parse(Attributes.Read("exposure", True), g_EngCultureInfo)
        End If

        If Me.GetVersion >= 2.2F AndAlso _
            Not Attributes.Contains("gamma") Then
            m_Gamma = Single.Parse(Attributes.Read("gamma", True), g_EngCultureInfo)
        End If

        ' The camera attributes are read before the base attributes.
        MyBase.ReadAttributes(Attributes)
    End Sub

End Class
End Namespace
