' Pairs an undoable element reference with the hash code it had when recorded, so the manager can
' find history entries and repoint them after the element is replaced by a new instance.
Imports N3Dv1.N3DElement
Namespace N3DUndo
    Public Class UndoInstance
        Inherits BaseElement
        Private m_Instance As Undo
        ''' <summary>
        ''' Save the hash code to update by other UI
        ''' </summary>
        Private m_HashCode As Integer
        ''' <summary>
        ''' Setting an instance recomputes the hash from it; setting Nothing stores 0, which the
        ''' manager treats as having no instance.
        ''' </summary>
        Friend Property Instance() As Undo
            Get
                Return m_Instance
            End Get
            Set(ByVal value As Undo)
                m_Instance = value
                If m_Instance IsNot Nothing Then
                    m_HashCode = m_Instance.GetHashCode()
                Else
                    m_HashCode = 0
                End If
            End Set
        End Property
        Friend Sub SetHashCode(ByVal v_HashCode As Integer)
            m_HashCode = v_HashCode
        End Sub
        ''' <summary>
        ''' the actual element hashcode
        ''' </summary>
        Public ReadOnly Property HashCode() As Integer
            Get
                Return m_HashCode
            End Get
        End Property

        Friend Sub New()
            m_Instance = Nothing
            m_HashCode = 0
        End Sub
        ''' <summary>
        ''' Records a hash without an instance reference.
        ''' </summary>
        Friend Sub New(ByVal v_HashCode As Integer)
            m_Instance = Nothing
            m_HashCode = 0
            m_HashCode = v_HashCode
        End Sub
        ''' <summary>
        ''' Stores only the hash of v_Instance; Instance remains Nothing until it is assigned.
        ''' </summary>
        Friend Sub New(ByVal v_Instance As Undo)
            m_Instance = Nothing
            m_HashCode = 0
            If v_Instance IsNot Nothing Then
                m_HashCode = v_Instance.GetHashCode()
            Else
                m_HashCode = 0
            End If
        End Sub

    End Class
End Namespace
