' Holds the scene's lights on top of the base instances class and passes the parent scene to the
' base constructor. It adds a light-type enumeration, a typed default Item that reads the
' inherited Collection by key or by position, and ToArray, which copies lights out in collection
' order.
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DException

Namespace N3DInstance


    Public NotInheritable Class Lights : Inherits BaseInstances

#Region "Class Initialization and termination"

        Public Sub New(ByVal v_Parent As Scene)

            MyBase.New(v_Parent)

        End Sub

#End Region


#Region "Methods"


        Public Enum LightType
            Point = 0
            SpotUniform = 1
            SpotCone = 2
            Infinity = 3
        End Enum

        Public Function ToArray(ByVal bOnlyVisible As Boolean) As System.Array

            ' Returns the lights (only the visible ones when bOnlyVisible is True) in collection order, or an empty array when none match.
            Dim arObjects(Me.m_colElement.Count - 1) As Light
            Dim iCount As Integer = -1

            For Each oLight As Light In Me.m_colElement
                If Not bOnlyVisible OrElse oLight.Visible = True Then
                    iCount += 1
                    arObjects(iCount) = oLight
                End If
            Next

            ' The array is sized for every light and then cut down to iCount + 1 entries, so 5
            ' lights with 2 visible give a 2-element array.
            ReDim Preserve arObjects(0 To iCount)
            Return arObjects

        End Function

#End Region

#Region "Properties"

        Default Public Overloads ReadOnly Property Item(ByVal vntIndexKey As Object) As Light
            Get
                Return CType(Me.m_colElement.Item(vntIndexKey), Light)
            End Get
        End Property

#End Region

    End Class

End Namespace
