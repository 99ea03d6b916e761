' Builds per-instance ray-tracing data for shapes. BasePrecalc holds the instance and shape it
' serves. Each subclass's Precalc computes a padded world-space bounding box from the instance's
' current transform and stores it on the instance. The mesh version then hands over to the mesh
' shape's own Precalc, so an instanced mesh continues into its children.
Namespace N3DShape.N3DPrecalc
Public MustInherit Class BasePrecalc
    Inherits N3DDispose

    Protected m_Instance As N3DInstance.BaseInstance
    Protected m_Shape As BaseShape
    Protected m_BoundAxisAlignWorld As BoundingBox
    ''' <summary>
    ''' Largest transformed size component from the last Precalc; subclasses multiply it by 0.005 to
    ''' pad their boxes.
    ''' </summary>
    Protected m_MaxSectionObject As Single

    Public Sub New(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As BaseShape)
        Call modNow3D.Initialize()
        Initialize(v_Instance, v_Shape)
    End Sub
    Private Sub Initialize(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As BaseShape)
        Try
            m_Instance = v_Instance
            m_Shape = v_Shape

            ' Resetting here means Clear also returns the world box to BoundingBox.Default.
            m_BoundAxisAlignWorld = BoundingBox.Default

        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    Public Overridable Overloads Sub Clear()
        Try
            Initialize(m_Instance, m_Shape)
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Drops only the instance reference; the shape reference stays.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            m_Instance = Nothing
        End If
        m_Disposed = True
    End Sub
    Friend ReadOnly Property BoundAxisAlignWorld() As BoundingBox
        Get
            Return m_BoundAxisAlignWorld
        End Get
    End Property
    Public MustOverride Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)
End Class

''' <summary>
''' This class Implements the raytracing optimized precalculating system for meshes...
''' </summary>
Public Class Mesh
    Inherits BasePrecalc

    Public Sub New(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As N3DShape.Mesh)
        MyBase.New(v_Instance, v_Shape)
        Initialize(v_Instance, v_Shape)
    End Sub
    Private Sub Initialize(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As N3DShape.Mesh)
        Try
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize(m_Instance, CType(m_Shape, N3DShape.Mesh))
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then

        End If
        m_Disposed = True
    End Sub
    ''' <summary>
    ''' Takes the largest of the instance's transformed X, Y and Z sizes and transforms every native
    ''' vertex by TransformMatrix into a box. The box is padded by 0.5% of that size and stored on
    ''' the instance; a size of (10, 3, 6) gives a padding of 0.05.
    ''' </summary>
    Public Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)
        Dim Box As BoundingBox
        Dim JMax As Integer
        Dim objMesh As N3DShape.Mesh
        Dim Mat As Matrix4
        Dim Pt() As Point3D
        Dim J As Integer

        If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Y Then
            If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Z Then
                m_MaxSectionObject = m_Instance.TransformedSize.X
            Else
                m_MaxSectionObject = m_Instance.TransformedSize.Z
            End If
        ElseIf m_Instance.TransformedSize.Y > m_Instance.TransformedSize.Z Then
            m_MaxSectionObject = m_Instance.TransformedSize.Y
        Else
            m_MaxSectionObject = m_Instance.TransformedSize.Z
        End If

        objMesh = CType(m_Shape, N3DShape.Mesh)
        Mat = m_Instance.TransformMatrix
        Box = BoundingBox.Default

        Pt = objMesh.GetArrayVerticesNative
        JMax = Pt.Length - 1

        If JMax > -1 Then
            For J = 0 To JMax
                Box.AddPoint(Mat.VertexMultiply(Pt(J)))
            Next
        End If

        Box.Increment(m_MaxSectionObject * 0.005!)

        m_Instance.Set_TransformedBoundBox(Box)

        ' Runs after the box is stored. When the shape is a MeshInstance, this dispatches to its
        ' override, which precalculates each child and, if requested, builds the octree.
        Call objMesh.Precalc(RTParameters, m_Instance)
    End Sub

End Class
End Namespace
