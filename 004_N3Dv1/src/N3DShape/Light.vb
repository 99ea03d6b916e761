' Defines a light as a shape: a double pyramid mesh of six vertices and eight blue faces that
' inherits its path handling from Path. The constructor calls modNow3D.Initialize and then
' Initialize, which builds the mesh and sets one Primitive.Sphere(32) as both ShapeScanLine and
' ShapeHitTest. Clear empties the base and then rebuilds the same mesh. Gouraud and Phong draw
' nothing, while wireframe and hit testing pass straight to Path. For ray tracing, every ray gets
' the same fixed distance, and no precalc data is made.
Imports System.Drawing.Drawing2D
Imports N3Dv1.N3DException
Imports N3Dv1.N3DShape.N3DPrecalc
Imports N3Dv1.N3DInstance

Namespace N3DShape
Public Class Light
    Inherits Path

#Region "Dichiarazione delle variabili"
    ''' <summary>
    ''' Each of the six vertices lies this distance from the origin on one axis.
    ''' </summary>
    Private Const cstStartDimension As Integer = 2000
    Private Const cstResPrimitives As Integer = 100
#End Region

#Region "Inizializzazione"
    Public Sub New()
        Call modNow3D.Initialize()
        Call Initialize()
    End Sub

    ''' <summary>
    ''' The mesh is built before the sphere is assigned, and any failure is rethrown wrapped in
    ''' N3DException.Exception.
    ''' </summary>
    Private Sub Initialize()
        Try
            ' Inizializzo la mesh della Luce
            Call LightCompute()

            ShapeScanLine = New Primitive.Sphere(32)
            ShapeHitTest = ShapeScanLine
        Catch ex As System.Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The base is cleared first so that the fixed indices 0 to 5 in LightCompute point at the
    ''' newly added vertices and not at old ones.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New N3Dv1.N3DException.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Creazione dell'oggetto"

    ''' <summary>
    ''' Indices follow the order of adding: 0 is the top (0,S,0), 1 to 4 form the ring around the Y
    ''' axis, and 5 is the bottom (0,-S,0).
    ''' </summary>
    Private Sub LightCompute()
        Dim S As Single = cstStartDimension

        'Calcolo i Vertici
        'Figura centrale
        Call MyBase.Add_PathVertex(0.0F, S, 0.0F)
        Call MyBase.Add_PathVertex(0.0F, 0.0F, -S)
        Call MyBase.Add_PathVertex(S, 0.0F, 0.0F)
        Call MyBase.Add_PathVertex(0.0F, 0.0F, S)
        Call MyBase.Add_PathVertex(-S, 0.0F, 0.0F)

        ' The four upper triangles fan out from vertex 0 around the ring 1, 2, 3, 4 and close back
        ' on 1.
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {0, 1, 2})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {0, 2, 3})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {0, 3, 4})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {0, 4, 1})

        ' Generica figura esterna
        Call MyBase.Add_PathVertex(0.0F, -S, 0.0F)

        ' The lower half reuses the ring vertices 1 to 4 with the bottom vertex 5.
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {5, 1, 2})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {5, 2, 3})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {5, 3, 4})
        Call MyBase.Add_Path(RGB(30, 90, 180), New Integer() {5, 4, 1})
    End Sub

#End Region

#Region "Operazioni"

    Public Overrides Sub FinishCompute()
        MyBase.FinishCompute()

    End Sub

#End Region

#Region "Camere"

#Region "Gouraud"
    ''' <summary>
    ''' Left empty, so a light gets no Gouraud shading.
    ''' </summary>
    Public Overrides Sub Gouraud(ByRef objInstance As BaseInstance, _
                                 ByRef objCamera As BaseCamera, _
                                 ByRef objViewPort As ViewPort, _
                                 ByRef colLights As N3DInstance.Light())
    End Sub
#End Region

#Region "Phong"
    ''' <summary>
    ''' Left empty, so a light gets no Phong shading.
    ''' </summary>
    Public Overrides Sub Phong(ByRef objInstance As BaseInstance, _
                               ByRef objCamera As BaseCamera, _
                               ByRef objViewPort As ViewPort, _
                               ByRef colLights As N3DInstance.Light())
    End Sub

#End Region

#Region "HitTest"
    Public Overrides Function HitTest(ByVal X As Integer, _
                             ByVal Y As Integer, _
                             ByRef objInstance As BaseInstance, _
                             ByRef objCamera As BaseCamera) As Single
        Dim flLast As Single = MyBase.HitTest(X, Y, objInstance, objCamera)

        Return flLast
    End Function
#End Region

#Region "Wireframe"
    Public Overrides Sub WireFrame(ByRef objInstance As BaseInstance, _
                      ByRef objCamera As BaseCamera, _
                      ByRef objViewPort As ViewPort, _
        Optional ByRef GP As GraphicsPath = Nothing)

        MyBase.WireFrame(objInstance, objCamera, objViewPort, GP)
    End Sub
#End Region
#End Region

#Region "SCANLINE"


#End Region

#Region "RAYTRACING"

    ' <summary>
    ' Overridde della funzione di intersezione.
    ' </summary>
    Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As N3DInstance.BaseInstance, _
                                         ByVal v_RTRay As Ray, _
                                         ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
        Dim tmpIntersectionPoint As New IntersectionPoint
        ' Only Distance is set, and it is the same for every ray.
        tmpIntersectionPoint.Distance = 1.0E+14F
        Return tmpIntersectionPoint
    End Function

    Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As BaseInstance) As BasePrecalc
        ' No precalc object is made for a light.
        Return Nothing
    End Function

#End Region

End Class
End Namespace
