''' <summary>
''' Carries what a click on a displayed element picked: the model object, a caller-chosen kind value
''' of the generic type, and the event arguments of the input event that caused it. The constructor
''' sets all three once, and the properties only read them back.
''' </summary>
Public Class N3DElementClickEventArgs(Of SelectionEnum)
    Inherits EventArgs

    Private m_EventArgs As EventArgs
    Private m_SelectionType As SelectionEnum
    Private m_SelectionObject As Object

    Public Sub New(ByVal v_SelectionObject As Object, ByVal v_SelectionType As SelectionEnum, ByVal e As EventArgs)
        m_SelectionObject = v_SelectionObject
        m_SelectionType = v_SelectionType
        m_EventArgs = e
    End Sub

    Public ReadOnly Property EventArgs() As EventArgs
        Get
            Return m_EventArgs
        End Get
    End Property

    Public ReadOnly Property SelectionType() As SelectionEnum
        Get
            Return m_SelectionType
        End Get
    End Property

    Public ReadOnly Property SelectionObject() As Object
        Get
            Return m_SelectionObject
        End Get
    End Property

End Class
