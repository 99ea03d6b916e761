' One history entry: the state recorded before a change, the state after it, and any nested
' changes recorded while the entry was open.
Namespace N3DUndo
    Public Class UndoStep
        Public PreviousValue As UndoValue
        Public NextValue As UndoValue
        Public SubSteps As New System.Collections.Generic.List(Of UndoStep)
        Friend Sub New(ByVal v_PreviousValue As UndoValue)
            Me.PreviousValue = v_PreviousValue
            ' Stays an empty placeholder until SetNext fills it at push end.
            Me.NextValue = New UndoValue
            Me.NextValue.Description = Me.PreviousValue.Description
        End Sub
        Friend Sub SetNext(ByVal v_NextValue As UndoValue)
            Me.NextValue = v_NextValue
        End Sub
    End Class
End Namespace
