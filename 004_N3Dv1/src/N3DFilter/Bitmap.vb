' Defines a filter named "Bitmap" whose elaboration does nothing with the render session it
' receives, so pulling it produces no value. Construction and Clear both reset the name, key and
' Index through Initialize, and Clear runs the base Clear first.
Imports N3Dv1.N3DElement


Namespace N3DFilter

    Public Class Bitmap : Inherits BaseFilter

#Region " Class Initialization and Termination "


        Public Sub New()

            modNow3D.Initialize()
            Initialize()

        End Sub

        Private Sub Initialize()

            Try


                m_Name = "Bitmap"

                m_OldKey = Me.m_Name 'Assegnazione nome dell'oggetto alla chiave
                MyBase.m_strKey = Me.m_Name

                m_Index = -1

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub


        Public Overridable Overloads Sub Clear()

            Try

                MyBase.Clear()
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If m_Disposed = False Then


            End If

            MyBase.Dispose(disposing)
            m_Disposed = True

        End Sub

#End Region

        ''' <summary>
        ''' Called by the base GetElaboration with the session a map pushed in; the body is empty,
        ''' so nothing is computed or set.
        ''' </summary>
        Public Overrides Sub GetElaboration(ByRef r_RenderSession As RenderSession)

        End Sub


    End Class

End Namespace
