Namespace N3DUndo

    ''' <summary>
    ''' UndoAction is a type parameter, not a class, so each implementer chooses what an action
    ''' holds.
    ''' </summary>
    Public Interface IUndo(Of UndoAction)

        ''' -----------------------------------------------------------------------------
        ''' <summary>
        ''' Add a new undo action to the ones in the stack. The redos will be lost
        ''' </summary>
        ''' <param name="v_UndoAction">
        ''' Undo action to add
        ''' </param>
        ''' <returns>
        ''' Undo action position in the UndoStack
        ''' </returns>
        ''' -----------------------------------------------------------------------------
        Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer

    End Interface

End Namespace
