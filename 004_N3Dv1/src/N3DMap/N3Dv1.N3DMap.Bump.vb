' Bump map node: it names itself and its key "Bump", and its output is the last input value
' multiplied by the intensity. Clear resets the base first and then restores the name.
Namespace N3DMap
    Public Class Bump

        Inherits Point3D

#Region " Constructor "
        Public Sub New()
            modNow3D.Initialize()
            Initialize()
        End Sub
#End Region

#Region " Private "
        Private Sub Initialize()
            Try
                m_Name = "Bump"
                m_strKey = m_Name
            Catch ex As Exception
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
                MyBase.Clear()
                ' Runs after the base Clear, so "Bump" replaces the name and key the base reset
                ' left.
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        Public Overrides Function ApplyMapAttributes(ByVal v_Intensity As Single) As N3Dv1.Point3D
            ' m_LastConnectionValue holds the raw input value stored before this is called.
            Return m_LastConnectionValue * v_Intensity
        End Function

#End Region


    End Class


End Namespace
