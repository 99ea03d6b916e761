' Defines an abstract editor overlay that follows the placement of a linked scene instance.
' Initialize drops any link, puts the editor at the top of the Z order, excludes it from
' selection, saving and scanline rendering, and has the subclass build its mesh. Setting a link,
' through the constructor or InstanceLinked, and every Changed event of the linked instance call
' Refresh_InstanceLinked_Attributes. That method takes the linked instance's transform list,
' rewrites its last entry from the linked pose with a uniform scale, and applies the list to the
' editor.
Imports N3Dv1

Public MustInherit Class N3DEditor : Inherits N3DInstance.BaseInstance
    Protected WithEvents m_InstanceLinked As N3DInstance.BaseInstance
    Private m_ScreenScale As Single

    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal v_InstanceLinked As N3DInstance.BaseInstance)
        Initialize()
        ' The link is set only after Initialize, because Initialize clears it.
        m_InstanceLinked = v_InstanceLinked
        Refresh_InstanceLinked_Attributes()
    End Sub

    Private Sub Initialize()
        Try
            m_InstanceLinked = Nothing
            m_ZOrder = Int16.MaxValue
            m_CanSelect = False
            m_CanSave = False
            m_CanRenderScanline = False
            Me.CreateMesh()
            m_ScreenScale = 1
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            ' Initialize runs after the base clear, so the link is dropped and CreateMesh builds
            ' the mesh again.
            Me.Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The link is released only on the first call, and m_Disposed is set only after the base
        ' dispose has run.
        If Not m_Disposed Then
            m_InstanceLinked = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Public Overrides ReadOnly Property InstanceType() As N3DInstance.BaseInstance.N3DInstanceType
        Get
            Return N3DInstance.BaseInstance.N3DInstanceType.Editor
        End Get
    End Property
    Public Property InstanceLinked() As N3DInstance.BaseInstance
        Get
            Return m_InstanceLinked
        End Get
        Set(ByVal Value As N3DInstance.BaseInstance)
            m_InstanceLinked = Value
            Refresh_InstanceLinked_Attributes()
        End Set
    End Property

    Private Sub m_InstanceLinked_Changed() Handles m_InstanceLinked.Changed
        Refresh_InstanceLinked_Attributes()
    End Sub
    Protected Overridable Sub Refresh_InstanceLinked_Attributes()
        ' With no link there is nothing to follow, so the editor's transform stays as it was.
        If m_InstanceLinked Is Nothing Then Exit Sub

        Dim mTras() As N3Dv1.TrasformList = m_InstanceLinked.Get_TrasformItem
        mTras(UBound(mTras)) = N3Dv1.TrasformList.GetDefault

        With m_InstanceLinked
            With mTras(UBound(mTras))
                .PosX = m_InstanceLinked.PosX
                .PosY = m_InstanceLinked.PosY
                .PosZ = m_InstanceLinked.PosZ
                .AngX = m_InstanceLinked.AngX
                .AngY = m_InstanceLinked.AngY
                .AngZ = m_InstanceLinked.AngZ
                .ScaleX = 1
                .ScaleY = 1
                .ScaleZ = 1
                .Scale = 1
                ' Scale is the linked instance's largest size divided by the editor's size on that
                ' axis. For example, linked sizes 4, 2, 1 with an editor SizeX of 2 give 2. Ties
                ' fall to the later axis: equal X and Y compare Y with Z, and equal Y and Z use Z.
                If m_InstanceLinked.SizeX > m_InstanceLinked.SizeY Then
                    If m_InstanceLinked.SizeX > m_InstanceLinked.SizeZ Then
                        .Scale = m_InstanceLinked.SizeX / Me.SizeX
                    Else
                        .Scale = m_InstanceLinked.SizeZ / Me.SizeZ
                    End If
                Else
                    If m_InstanceLinked.SizeY > m_InstanceLinked.SizeZ Then
                        .Scale = m_InstanceLinked.SizeY / Me.SizeY
                    Else
                        .Scale = m_InstanceLinked.SizeZ / Me.SizeZ
                    End If
                End If

                ' The rotation flag is off only when all three angles are exactly zero. The
                ' quaternion is copied either way.
                .UseRotation = Not (.AngX = 0 And .AngY = 0 And .AngZ = 0)
                .Quaternion = m_InstanceLinked.QuaternionTransform
                Me.Refresh_Trasform(mTras)
            End With
        End With
    End Sub
    Public Sub RescaleToScreen(ByVal objCamera As N3DInstance.Camera)

    End Sub
    Protected MustOverride Sub CreateMesh()
End Class
