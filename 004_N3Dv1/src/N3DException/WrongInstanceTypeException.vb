Namespace N3DException
''' <summary>
''' Handle errors with Instance Type
''' </summary>
    Public Class WrongInstanceTypeException : Inherits ApplicationException

        Public Sub New(ByVal InstanceType As String)
            ' The message is this prefix followed by InstanceType exactly as passed.
            MyBase.New("The Instance Type must be " & InstanceType)
        End Sub


    End Class
End Namespace
