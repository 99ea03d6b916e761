' Defines a single-valued map named "Rough": its input connection is set to 1.0 on construction,
' and ApplyMapAttributes multiplies a value by the map's intensity. Clear replaces the base
' connection with a new Single one, then Initialize sets the name and the 1.0 input again.
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DShader.N3DMaterial
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DTexture

Namespace N3DMap


    Public Class Rough : Inherits BaseMap(Of Single)

        Public Sub New()
            MyBase.New(New N3DConnection.Single(Nothing))
            modNow3D.Initialize()
            Initialize()
        End Sub


        Private Sub Initialize()

            Try

                'Name
                MyBase.m_Name = "Rough"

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

            ' For example, a value of 2.0 with an intensity of 0.25 gives 0.5.
            Return myValue * Me.m_Intensity

        End Function


    End Class

End Namespace
