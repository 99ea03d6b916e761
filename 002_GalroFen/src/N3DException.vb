' Defines three application exceptions. The general one takes its message from a wrapped exception
' and appends a line with the time, message and stack trace to ErrorLog.txt. The other two carry
' fixed messages.
Imports Microsoft.DirectX.Direct3D
Imports System.IO
Imports System.Math

Public Class N3DException
    Inherits ApplicationException

    Public Sub New(ByVal objException As Exception)
        MyBase.New(objException.Message)

        Dim objSw As StreamWriter
        Try
            ' Passing True opens the file in append mode, so each wrapped exception adds a line
            ' after earlier ones. The relative path resolves against the current directory.
            objSw = New StreamWriter("ErrorLog.txt", True)
            objSw.Write(Now.ToString & " " & objException.Message & " " & objException.StackTrace & vbNewLine)
            objSw.Close()
        Catch ex As IOException
            ' The log line is optional; the exception is still constructed.
        Catch ex As UnauthorizedAccessException
            ' The log line is optional; the exception is still constructed.
        End Try
    End Sub
End Class

Public Class N3DCameraNotInSceneException
    Inherits ApplicationException

    Public Sub New()
        MyBase.New("The Camera must be associated at a Scene")
    End Sub
End Class

Public Class N3DRunTimeJustUsedException
    Inherits ApplicationException

    Public Sub New()
        MyBase.New("The Run-Time option is just used from another N3DViewer!")
    End Sub
End Class
