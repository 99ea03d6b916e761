' An Object whose shape is fixed to a primitive cube, which is named and coloured at construction
' while undo pushes are locked.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DUndo
Namespace N3DInstance.N3DObject
    Public Class Cube
        Inherits [Object]
        ' Create a new Cube InstanceObject

#Region "constructors"
        Public Sub New()
            MyBase.New()

            Me.InitializeSpecialClass()
        End Sub
#End Region

#Region "Operation"
        Private Sub InitializeSpecialClass()
            ' The lock is released in Finally, so a failing setup does not leave undo pushes
            ' locked.
            Dim i As Integer = g_UndoManager.LockPush

            Try
                MyBase.Shape = New N3DShape.Primitive.Cube
                Me.Name = "Cube"
                Me.Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 192))
            Catch err As System.Exception
                Throw New Exception(err)
            Finally
                g_UndoManager.UnLockPush(i)
            End Try

        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Assigned shapes are ignored, so the instance keeps the cube set at construction.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property Shape() As N3DShape.BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal Value As N3DShape.BaseShape)
            End Set
        End Property
#End Region

    End Class
End Namespace
