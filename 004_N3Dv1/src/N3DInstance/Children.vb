' Holds the child instances of one instance and keeps a read-only link to that owning instance,
' which is passed to the constructor. The constructor runs the shared modNow3D.Initialize first,
' then its own setup, which switches off recursive enumeration for this collection.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DEventArgs
Imports N3Dv1.N3DUndo

Namespace N3DInstance
Public NotInheritable Class Children
    Inherits BaseInstances

#Region "Data"
    Private m_InstanceFather As BaseInstance
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Create a new children collection.
    ''' </summary>
    Public Sub New(ByVal v_InstanceFather As BaseInstance)
        MyBase.New()

        m_InstanceFather = v_InstanceFather

        modNow3D.Initialize()
        Initialize()

    End Sub
#End Region

#Region "Destructors"
#End Region

#Region "Operation"
    Private Sub Initialize()
        Try
            m_RicorsiveEnumerator = False
        Catch err As System.Exception
            ' Any failure is rethrown wrapped in the project's Exception type.
            Throw New Exception(err)
        End Try
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property InstanceFather() As BaseInstance
        Get
            Return m_InstanceFather
        End Get
    End Property
#End Region

#Region "Recursive Add/Remove"
#End Region
End Class
End Namespace
