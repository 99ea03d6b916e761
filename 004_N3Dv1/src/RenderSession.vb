''' <summary>
''' Represent the info guarded during a ray tracing algorithm...
''' </summary>
Public NotInheritable Class RenderSession
#Region " Variables "

    ' Common data
    ' In a Photon mapping algorithm used by AreaLight...
    Public N As Point3D        ' Normal NULL ??
    Public NOld As Point3D
    ' Point sur lequel on va calculer la lumière
    Public P As Point3D       ' Point ray tracing algorithm
    ' Vecteur du point de vue vers P...
    Public V As Point3D       ' ! Not Normalize
    ' Vecteur de P vers la lumière.
    Public L As Point3D
    Public Scene As Scene
    ' instance de la primitive sur laquelle on travaille...
    ' Case of the PhongMaterialShader4: Reflection, Refraction ...
    Public Instance As N3DInstance.BaseInstance
    Public Material As N3DMaterial.BaseMaterial
    Public Maps As N3DMap.Maps

    ' Ray Tracing Variables
    ' Nombre d'intersections de la lumière
    Public Intersections As Integer
    ' Ray for trace the ray traicing algorithm
    Public Ray As Ray

    ' Recursion Depth...
    Public Depth As Integer

    ' information concerning to the camera
    Public Camera As N3DInstance.BaseCamera
    ' Pour les shaders d'ombres volumetriques
    Public wo As Point3D

#End Region

    ''' <summary>
    ''' Copies every field one by one. Ray is a class, so the copy and the original refer to the
    ''' same Ray object.
    ''' </summary>
    Public Function Clone() As RenderSession
        Dim retval As New RenderSession
        retval.N = Me.N
        retval.NOld = Me.NOld
        retval.P = Me.P
        retval.V = Me.V
        retval.L = Me.L
        retval.Scene = Me.Scene
        retval.Instance = Me.Instance
        retval.Material = Me.Material
        retval.Maps = Me.Maps
        retval.Intersections = Me.Intersections
        retval.Ray = Me.Ray
        retval.Depth = Me.Depth
        retval.Camera = Me.Camera
        retval.wo = Me.wo

        Return retval
    End Function
#Region " File .LOG Variables "

    ''' <summary>
    ''' V is derived from P, so P must be assigned first. V ends up as P normalized, and NOld is
    ''' set to the same normal as N.
    ''' </summary>
    Public Sub SetScanLinePoint(ByVal v_P As Point3D, ByVal v_N As Point3D)
        Me.P = v_P
        Me.N = v_N
        Me.NOld = Me.N
        V = P
        v.Normalize()
    End Sub

    Public Sub SetScanLineAttributes(ByVal v_Camera As N3DInstance.BaseCamera, _
                                     ByVal v_Scene As Scene, _
                                     ByVal v_Instance As N3DInstance.BaseInstance, _
                                     ByVal v_Material As N3DMaterial.BaseMaterial)
        Instance = v_Instance
        Material = v_Material
        ' With a null material, Maps keeps the value from the previous call.
        If Material IsNot Nothing Then
            Me.Maps = Material.Maps
        End If
        Camera = v_Camera
        Scene = v_Scene
        ' Every session reset here shares the one Ray.Zero object, whose public fields are
        ' writable.
        Ray = Ray.Zero
    End Sub

    Public Sub SetRTAttributes(ByVal v_Camera As N3DInstance.BaseCamera, _
                                     ByVal v_Scene As Scene, _
                                     ByVal v_Instance As N3DInstance.BaseInstance, _
                                     ByVal v_Material As N3DMaterial.BaseMaterial, _
                                     ByVal v_Ray As Ray)
        Instance = v_Instance
        Material = v_Material
        If Material IsNot Nothing Then
            Me.Maps = Material.Maps
        End If
        Camera = v_Camera
        Scene = v_Scene
        Ray = v_Ray
    End Sub
#End Region    ' File .LOG Variables

End Class
