Namespace N3DException
''' <summary>
''' Handle error because the Instance hadn't any Shape
''' </summary>
    Public Class ShapeNotAssociated : Inherits ApplicationException

        Public Sub New()
            ' Fixed message; the constructor takes no detail about the instance.
            MyBase.New("Shape not associated")
        End Sub

    End Class

End Namespace
