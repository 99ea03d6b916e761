Option Explicit On 
Option Strict On


Public MustInherit Class N3DDispose
    Implements IDisposable

    Protected m_Disposed As Boolean = False

#Region "Inizializzazione ed eliminazione risorse"

    ''' <summary>
    ''' A handler sets bCancel to True to stop disposal.
    ''' </summary>
    Public Event BeforeDispose(ByVal source As N3DDispose, ByRef bCancel As Boolean)
    'Implementa IDisposable.
    ' La classe derivate troverà conveniente sovrapporre Dispose(disposing As Boolean)
    ' per liberare tutte le risorse specifiche della classe stessa e derivate 
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dim blnCancel As Boolean = False
        ' All handlers share bCancel, so the value left by the last handler decides.
        RaiseEvent BeforeDispose(Me, blnCancel)
        ' A cancelled call skips cleanup and finalizer suppression, so Dispose can be called again
        ' later.
        If blnCancel = True Then
            Exit Sub
        End If
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' I derivati sovrappongono questo metodo.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            ' dispongono gli oggetti di proprietà
            ' liberano le risorse non gestite
        End If
        ' Once this is set, later calls skip the cleanup block.
        Me.m_Disposed = True
    End Sub

    Protected Overloads Overrides Sub Finalize()
        ' Non cambiare questo codice: mettere il codice di pulizia in
        ' Dispose(disposing As Boolean).
        MyBase.Finalize()
    End Sub

#End Region

End Class
