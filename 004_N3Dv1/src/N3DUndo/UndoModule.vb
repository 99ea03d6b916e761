Namespace N3DUndo
    ''' <summary>
    ''' One manager shared by every element. Undo checks it for Nothing before each push.
    ''' </summary>
    Public Module UndoModule
        ''' <summary>
        ''' Global undo manager
        ''' </summary>
        Public g_UndoManager As New UndoManager
    End Module
End Namespace
