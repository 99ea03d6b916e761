' Defines a single-valued map named "Specular" whose input connection starts at 1.0 and whose
' ApplyMapAttributes returns a value multiplied by the map's intensity. Clear passes the base a
' new Single connection with no owner and then sets the name and the 1.0 input again through
' Initialize.
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DShader.N3DMaterial
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DTexture

Namespace N3DMap


    Public Class Specular : Inherits BaseMap(Of Single)

        Public Sub New()
            MyBase.New(New N3DConnection.Single(Nothing))
            modNow3D.Initialize()
            Initialize()
        End Sub


        Private Sub Initialize()

            Try

                'Name
                MyBase.m_Name = "Specular"

                'Intensità luminosa della componete di riflessione speculare del colore
                InConnection.SetValue(1.0F)

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Public Overridable Overloads Sub Clear()

            Try

                MyBase.Clear(New N3DConnection.Single(Nothing))
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Public Overrides Function ApplyMapAttributes(ByVal myValue As Single) As Single

            ' For example, a value of 1.0 with an intensity of 0.3 gives 0.3, and an intensity of
            ' zero always gives zero.
            Return myValue * Me.m_Intensity

        End Function

    End Class

End Namespace
