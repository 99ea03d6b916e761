' An Object whose shape is fixed to a primitive cone, built at construction with the given detail
' count (16 by default) and named and coloured without recording undo.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DUndo
Namespace N3DInstance.N3DObject
    Public Class Cone
        Inherits [Object]
        ' Create a new Cone InstanceObject

#Region "constructors"
        Public Sub New()
            MyBase.New()

            Me.InitializeSpecialClass(16)
        End Sub
        Public Sub New(ByVal v_Details As Integer)
            MyBase.New()

            Me.InitializeSpecialClass(v_Details)
        End Sub
#End Region

#Region "Operation"
        Private Sub InitializeSpecialClass(ByVal v_Details As Integer)
            ' Undo pushes are locked while the shape, name and colour are set, and the lock is
            ' released in Finally even when setup fails; errors are rethrown wrapped.
            Dim i As Integer = g_UndoManager.LockPush

            Try
                MyBase.Shape = New N3DShape.Primitive.Cone(v_Details)
                Me.Name = "Cone"
                Me.Color = N3DColor.ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 192))
            Catch err As System.Exception
                Throw New Exception(err)
            Finally
                g_UndoManager.UnLockPush(i)
            End Try

        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' The setter ignores every value, so the shape stays the cone set at construction; the
        ''' DirectCast in Details relies on this.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property Shape() As N3DShape.BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal Value As N3DShape.BaseShape)
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the detail count of the cone primitive itself.
        ''' </summary>
        Public Property Details() As Integer
            Get
                Return DirectCast(MyBase.Shape, N3DShape.Primitive.Cone).Details
            End Get
            Set(ByVal Value As Integer)
                DirectCast(MyBase.Shape, N3DShape.Primitive.Cone).Details = Value
            End Set
        End Property
#End Region

    End Class
End Namespace
