' Exception types for the library: a wrapper that takes the message of another exception and
' appends it, with a timestamp and stack trace, to a log file, and several parameterless
' exceptions with fixed messages.
Namespace N3DException
    Public Class [Exception]
        Inherits System.ApplicationException
        ''' <summary>
        ''' Only the message is carried over; the original exception is not kept as the inner
        ''' exception.
        ''' </summary>
        Public Sub New(ByVal objException As System.Exception)
            MyBase.New(objException.Message)
            'Log the error
            Try
                ' A relative path, so the log is written to the current working directory, and
                ' True appends to an existing file.
                Dim w As New IO.StreamWriter("ErrorLog.txt", True)
                w.Write(Now.ToString + " " + objException.Message + " " _
                + objException.StackTrace + vbCrLf)
                w.Close()
                w.Dispose()
            Catch ex As IO.IOException
                ' The log line is optional; the exception is still constructed.
            Catch ex As UnauthorizedAccessException
                ' The log line is optional; the exception is still constructed.
            End Try
        End Sub
    End Class
    ''' <summary>
    ''' Like the classes below, takes no arguments and carries a fixed message.
    ''' </summary>
    Public Class AddingOjectNullException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("Instance Null")
        End Sub

    End Class
    Public Class ScreenBufferNothingException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("The Screen buffer has been set to nothing! " + _
                             "Use the SetScreen method of the Camera.")
        End Sub

    End Class
    Public Class CameraNotInSceneException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("The Camera must be associated at a Scene")
        End Sub

    End Class
    Public Class CameraNothingException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("The Camera attribute of the ViewPort has been set to nothing!")
        End Sub

    End Class
    Public Class FileTypeWrongException
        Inherits ApplicationException

        Public Sub New()
            MyBase.New("File Type Wrong!")
        End Sub

    End Class

End Namespace
