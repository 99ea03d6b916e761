Imports N3Dv1.N3DElement
Imports N3Dv1.N3DShape


Namespace N3DInstance


    ''' <summary>
    ''' Holds the default camera keyed "Camera" after New or Clear, since Initialize adds it each
    ''' time.
    ''' </summary>
    Public NotInheritable Class Cameras : Inherits BaseInstances

#Region "Class Initialization and Termination"

        ''' <summary>
        ''' Initialize Camera Instance
        ''' </summary>

        Public Sub New()

            modNow3D.Initialize()
            Initialize()

        End Sub

        Public Sub New(ByVal v_Parent As Scene)

            ' The parent is assigned before Initialize, so it is already set when the default
            ' camera is added.
            m_Parent = v_Parent
            modNow3D.Initialize()
            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                'Add Camera
                Me.Add(New Camera, "Camera")


            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        Public Overloads Sub Clear()

            Try

                MyBase.Clear()
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Methods"

        Public Enum N3DCameraType
            N3DCNormal = 1
            N3DCPanorama = 2
            N3DCOrthographic = 3
        End Enum

        Public Function ToArray(ByVal bOnlyVisible As Boolean) As System.Array

            ' Sized for every camera, then trimmed to the visible ones (all of them when bOnlyVisible
            ' is False) in collection order. With none taken, iCount stays -1 and ReDim Preserve
            ' (0 To -1) yields an empty array.
            Dim arObjects(Me.m_colElement.Count - 1) As Camera
            Dim iCount As Integer = -1

            For Each oCamera As Camera In Me.m_colElement
                If Not bOnlyVisible OrElse oCamera.Visible = True Then

                    iCount += 1
                    arObjects(iCount) = oCamera

                End If
            Next

            ReDim Preserve arObjects(0 To iCount)
            Return arObjects

        End Function

#End Region

#Region "Properties"
        ''' <param name="vntIndexKey">Rappresenta Il nome dell'elemento</param>
        ''' <value>
        ''' Restistuisce il riferimento all'elemento all'interno della collection
        ''' </value>
        ''' <returns>Restituisce un riferimento alll'elemento che corrisponde al nome
        ''' contento in vntInexKey</returns>
        ''' <remarks>La proprietà imposta e legge considerando che l'indice è il nome 
        ''' dell'elemento all'interno della Collection
        ''' </remarks>
        Default Public Overloads ReadOnly Property Item(ByVal vntIndexKey As Object) As Camera
            Get
                ' Accepts a key or a 1-based index as the Collection does; an unknown key throws.
                Return CType(Me.m_colElement.Item(vntIndexKey), Camera)
            End Get
        End Property

#End Region

    End Class

End Namespace
