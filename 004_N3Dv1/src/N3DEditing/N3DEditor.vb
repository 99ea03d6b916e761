' Base for editors that follow a linked instance: each refresh takes the linked instance's
' transform list, replaces its last entry with that instance's position, rotation and quaternion
' at the editor's own screen scale, and hands the list to Refresh_Trasform. The refresh runs when
' the link is set and whenever the linked instance raises Changed. RescaleToScreen recomputes the
' screen scale from the camera and passes the viewport on to child editors.
Namespace N3DEditing

Public MustInherit Class N3DEditor
    Inherits N3DInstance.BaseInstance

#Region " Base Class Methods "


    Public Sub New()

        Call Me.Initialize()

    End Sub

    Private Sub Initialize()

        Try

            m_InstanceLinked = Nothing
            m_ZOrder = System.Int16.MaxValue
            m_CanSelect = False
            m_CanSave = False
            m_CanRenderScanline = False
            m_EnableUndo = False
            ' CreateMesh runs inside the base constructor, before any derived field initializers
            ' or constructor body, and again on every Clear, so an override must not depend on
            ' them.
            Call CreateMesh()
            m_ScreenScale = 1.0

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            Call MyBase.Clear()
            Call Initialize()

        Catch ex As System.Exception

            Throw New N3DException.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not (m_Disposed) Then

            m_InstanceLinked = Nothing

        End If

        Call MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub

    Public Overrides Property Father() As N3DInstance.BaseInstance
        Get
            Return MyBase.Father
        End Get
        Set(ByVal Value As N3DInstance.BaseInstance)


            ' A Scene is ignored without error, so the editor keeps its previous father.
            If Not (TypeOf Value Is Scene) Then
                MyBase.Father = Value
            End If

        End Set
    End Property

#End Region

#Region " DeclaresAndEvents"

    ''' <summary>
    ''' As a WithEvents field, assigning it moves the Changed subscription to the new instance, and
    ''' assigning Nothing drops it.
    ''' </summary>
    Protected WithEvents m_InstanceLinked As N3DInstance.BaseInstance
    Private m_ScreenScale As Single

#End Region

#Region " Properties "

    Public Overridable Property InstanceLinked() As N3DInstance.BaseInstance
        Get
            Return m_InstanceLinked
        End Get
        Set(ByVal Value As N3DInstance.BaseInstance)

            m_InstanceLinked = Value
            Refresh_InstanceLinked_Attributes()

        End Set
    End Property

#End Region

#Region " Methods "

    Protected MustOverride Sub CreateMesh()

    Private Sub m_InstanceLinked_Changed() Handles m_InstanceLinked.Changed

        Call Refresh_InstanceLinked_Attributes()

    End Sub

    Protected Overridable Sub Refresh_InstanceLinked_Attributes()

        If m_InstanceLinked IsNot Nothing Then

            Dim v_Tranform() As TrasformList = m_InstanceLinked.Get_TrasformItem()

            ' The linked instance's list must hold at least one entry; the last one is replaced by
            ' a fresh default, not edited.
            v_Tranform(v_Tranform.Length - 1) = TrasformList.Default

            With v_Tranform(v_Tranform.Length - 1)
                .PosX = m_InstanceLinked.Position.X
                .PosY = m_InstanceLinked.Position.Y
                .PosZ = m_InstanceLinked.Position.Z
                .AngX = CType(m_InstanceLinked.Rotation.X, Single)
                .AngY = CType(m_InstanceLinked.Rotation.Y, Single)
                .AngZ = CType(m_InstanceLinked.Rotation.Z, Single)

                ' The editor follows the position and rotation of the linked instance but not its
                ' size: its own scale is the one RescaleToScreen sets for the screen.
                .ScaleX = CType(1.0, Single)
                .ScaleY = CType(1.0, Single)
                .ScaleZ = CType(1.0, Single)
                .Scale = m_ScreenScale

                ' Rotation is turned on unless all three angles are exactly zero.
                .UseRotation = (If((v_Tranform(v_Tranform.Length - 1).AngX = 0 And v_Tranform(v_Tranform.Length - 1).AngY = 0 And v_Tranform(v_Tranform.Length - 1).AngZ = 0), False, True))

                .Quaternion = m_InstanceLinked.QuaternionTransform()

            End With

            Call Refresh_Trasform(v_Tranform)

        End If

    End Sub

    ''' <summary>
    ''' Sizes the editor, and the editors it holds, so that it keeps the same size on the
    ''' viewport's screen wherever the linked instance stands: a unit scale at a depth where the
    ''' view is cstScreenSpan units high, and in proportion to the view's height elsewhere.
    ''' </summary>
    Public Sub RescaleToScreen(ByVal objViewPort As ViewPort)
        If m_InstanceLinked Is Nothing OrElse objViewPort Is Nothing OrElse objViewPort.Camera Is Nothing Then Exit Sub

        m_InstanceLinked.Transform(objViewPort.Camera)
        ' Example: a camera-space Z of -10000 and a zoom of 90 give tan(45°) = 1, a height of
        ' 10000 and a scale of 10000 / 8000 = 1.25; any height under 1, as at zero or positive Z,
        ' is raised to 1, so the scale never falls below 1 / 8000.
        Dim sViewHeight As Single = -m_InstanceLinked.TransformedPosition.Z * CSng(Math.Tan(Radians(objViewPort.Camera.Zoom) / 2))
        m_ScreenScale = Math.Max(sViewHeight, 1.0F) / cstScreenSpan
        Refresh_InstanceLinked_Attributes()

        For Each objChild As N3DInstance.BaseInstance In Children
            ' Only children that are editors are rescaled, each against its own linked instance.
            If TypeOf objChild Is N3DEditor Then CType(objChild, N3DEditor).RescaleToScreen(objViewPort)
        Next
    End Sub

    Private Const cstScreenSpan As Single = 8000.0F
#End Region

End Class

End Namespace
