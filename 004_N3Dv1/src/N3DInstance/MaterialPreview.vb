' An Object whose construction runs the shared modNow3D.Initialize and turns off undo recording.
' Its Material property reads and writes m_Material directly in place of the base implementation.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DEventArgs
Imports N3Dv1.N3DUndo
Imports N3DXML

Namespace N3DInstance
Public Class MaterialPreview
    Inherits [Object]

#Region "constructors"
    Public Sub New()
        MyBase.New()

        modNow3D.Initialize()
        Me.Initialize()
    End Sub
#End Region

#Region "Operation"
    Private Sub Initialize()
        Me.m_EnableUndo = False
    End Sub
#End Region

#Region "Properties"
    Public Overrides Property Material() As N3Dv1.N3DMaterial.BaseMaterial
        Get
            Return Me.m_Material
        End Get
        Set(ByVal Value As N3Dv1.N3DMaterial.BaseMaterial)
            Me.m_Material = Value
        End Set
    End Property
#End Region

End Class
End Namespace
