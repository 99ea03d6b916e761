' Keeps a module-wide keyed collection of ThreadAnimation records, each holding an index, a thread
' and a render flag, and extends the N3Dv1 scene object with fields for direction, start rotation,
' start time, animation state and a saved color.
Imports N3Dv1
Imports N3Dv1.N3DInstance
Imports System.Drawing
Imports Microsoft.DirectX.Direct3D
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Forms
Imports System.Threading

Module Module1

    Public g_colObjThreads As New Collection

#Region " Threads "
    Public Class ThreadAnimation
        Public Index As Integer
        Public Thread As Thread
        Public Render As Boolean

        Public Sub SetRender(ByVal bValue As Boolean)
            Me.Render = bValue
        End Sub

    End Class

    Public Function GetItemTA(ByVal strKey As String) As ThreadAnimation
        ' Checking Contains first makes an unknown key return Nothing rather than the exception
        ' the Collection indexer raises for it.
        If g_colObjThreads.Contains(strKey) Then
            Return g_colObjThreads(strKey)
        Else
            Return Nothing
        End If
    End Function
#End Region

End Module

Public Class N3DInterface
    Inherits N3Dv1.N3DInstance.Object

    Public Direction As Point3D
    Public StartQuaternion As N3Dv1.Quaternion
    Public StartAnimDate As Date
    Public Animation As Boolean
    Public OldColor As System.Drawing.Color
End Class
