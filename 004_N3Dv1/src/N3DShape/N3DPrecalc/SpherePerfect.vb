' Prepares a sphere instance for ray tracing by caching its radius terms and storing an
' axis-aligned box around its transformed center on the instance.
Namespace N3DShape.N3DPrecalc
''' <summary>
''' This class Implements the raytracing optimized precalculating system...
''' </summary>
Public Class SpherePerfect
    Inherits BasePrecalc

    ''' <summary>
    ''' Cached by Precalc: InvRadius is 1/radius and RadiusSQR is radius squared.
    ''' </summary>
    Public InvRadius As Single
    Public RadiusSQR As Single

    Public Sub New(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As Primitive.SpherePerfect)
        MyBase.New(v_Instance, v_Shape)
        Initialize(v_Instance, v_Shape)
    End Sub
    Private Sub Initialize(ByVal v_Instance As N3DInstance.BaseInstance, ByVal v_Shape As Primitive.SpherePerfect)
        Try
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()

            Initialize(m_Instance, CType(m_Shape, Primitive.SpherePerfect))
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then

        End If
        m_Disposed = True
    End Sub
    Public Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)

        Dim Radius As Single

        ' The radius is half the transformed X size, so X is taken as the diameter. An X size of 4
        ' gives radius 2, InvRadius 0.5 and RadiusSQR 4. A zero X size makes InvRadius positive
        ' infinity under Single division.
        Radius = m_Instance.TransformedSize.X * 0.5!

        InvRadius = 1 / Radius
        RadiusSQR = Radius * Radius
        If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Y Then
            If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Z Then
                m_MaxSectionObject = m_Instance.TransformedSize.X
            Else
                m_MaxSectionObject = CSng(m_Instance.TransformedSize.Z)
            End If
        ElseIf m_Instance.TransformedSize.Y > m_Instance.TransformedSize.Z Then
            m_MaxSectionObject = CSng(m_Instance.TransformedSize.Y)
        Else
            m_MaxSectionObject = CSng(m_Instance.TransformedSize.Z)
        End If

        Dim MB As BoundingBox = BoundingBox.Default

        ' The box spans the center plus and minus the radius on each axis. Increment is then
        ' passed 0.5% of the largest transformed size, which is 0.02 for a largest size of 4.
        MB.AddPoint(m_Instance.TransformedPosition.X + Radius, m_Instance.TransformedPosition.Y + Radius, m_Instance.TransformedPosition.Z + Radius)
        MB.AddPoint(m_Instance.TransformedPosition.X - Radius, m_Instance.TransformedPosition.Y - Radius, m_Instance.TransformedPosition.Z - Radius)
        MB.Increment(m_MaxSectionObject * 0.005!)

        m_Instance.Set_TransformedBoundBox(MB)
    End Sub

End Class
End Namespace
