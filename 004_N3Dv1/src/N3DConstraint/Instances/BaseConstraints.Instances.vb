' Holds constraints that each act on an ordered set of instances. BaseConstraint is itself an
' instance collection whose Add lets the subclass veto or prepare an instance in BeforeAddInstance
' before storing it under the instance's Key; Constraints collects such constraints for a scene.
' IK treats its members as a chain in insertion order where only the last member's position may
' change, and that change, or a move of the first member, turns earlier members about Z until the
' last one nears the target.
Imports N3Dv1.N3DInstance

Namespace N3DConstraint.Instances

    Public MustInherit Class BaseConstraint
        Inherits N3DElement.BaseElements

#Region "Protected Methods"
        ''' <summary>
        ''' Setting Cancel makes Add return Nothing without storing the instance; an implementation
        ''' may also throw, which Add passes on since it has no handler.
        ''' </summary>
        Protected MustOverride Sub BeforeAddInstance(ByRef objInstance As BaseInstance, ByRef Cancel As Boolean)
#End Region

#Region "Public Methods"
        Public Overloads Function Add(ByRef objInstance As BaseInstance) As BaseInstance
            Dim bCancel As Boolean = False
            BeforeAddInstance(objInstance, bCancel)
            If bCancel Then Return Nothing
            ' The instance's own Key is the storage key, so adding the same instance twice leaves
            ' the outcome to MyBase.Add.
            Dim sKey As String = objInstance.Key
            Return CType(MyBase.Add(CType(objInstance, N3DElement.BaseElement), sKey), BaseInstance)
        End Function
#End Region

    End Class

    Public NotInheritable Class Constraints
        Inherits N3DElement.BaseElements

#Region "Class Constructor"
        Public Sub New(ByVal v_ParentScene As Scene)
            m_Parent = v_ParentScene
            Call modNow3D.Initialize()
            Initialize()
        End Sub
#End Region

#Region "Class Initialize"
        Private Sub Initialize()
            Try
                'Initialize
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Public Methods"
        Public Overloads Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Class Dispose"
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not Me.m_Disposed Then
                If disposing Then
                    If Not (m_colElement Is Nothing) Then
                        'Free other state (managed objects).
                        Dim item As BaseConstraint
                        For Each item In m_colElement
                            item.Dispose()
                        Next item
                        m_colElement = Nothing
                    End If
                End If
                m_Parent = Nothing
            End If

            Call MyBase.Dispose(disposing)

            m_Disposed = True

        End Sub
#End Region

#Region "Public Properties"
        Default Public Shadows ReadOnly Property Item(ByVal strKey As String) As N3DConstraint.Instance.BaseConstraint
            Get
                If m_colElement.Contains(strKey) Then
                    Return CType(m_colElement(strKey), N3DConstraint.Instance.BaseConstraint)
                Else
                    Return Nothing
                End If
            End Get
        End Property


        Default Public Shadows ReadOnly Property Item(ByVal iIndex As Integer) As N3DConstraint.Instance.BaseConstraint
            Get
                If iIndex >= 1 And iIndex <= m_colElement.Count Then
                    Return CType(m_colElement(iIndex), N3DConstraint.Instance.BaseConstraint)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Overloads Function Add(ByRef objConstraint As BaseConstraint, Optional ByRef sKey As String = "") As BaseConstraint
            Try
                ' ByRef key: an empty caller variable is replaced with InstancesConstraint, so
                ' keyless adds all share one key.
                If sKey = "" Then sKey = "InstancesConstraint"
                objConstraint.Parent = m_Parent
                Return CType(MyBase.Add(CType(objConstraint, N3DElement.BaseElement), sKey), BaseConstraint)

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Function
#End Region

    End Class

    Public Class IK
        Inherits BaseConstraint

#Region "Protected Methods"
        ''' <summary>
        ''' The first member becomes the chain's root and is only watched for completed position
        ''' changes, which re-solve the chain. Each later member is checked, reset and locked before
        ''' Add stores it.
        ''' </summary>
        Protected Overrides Sub BeforeAddInstance(ByRef objInstance As BaseInstance, ByRef Cancel As Boolean)
            If Count > 0 Then
                If Not objInstance.Father Is Nothing Then
                    ' Rejection is by exception, so nothing is stored; a father with two children
                    ' cannot join.
                    If objInstance.Father.Children.Count > 1 Then
                        Cancel = False
                        Throw New Exception("Instance father has more than one children!")
                    End If
                    ' m_colElement is 1-based, so this is the most recently added member; the new
                    ' instance must hang directly from it.
                    If Not m_colElement(m_colElement.Count).Equals(objInstance.Father) Then
                        Cancel = False
                        Throw New Exception("The instance must be connected with previous instance!")
                    End If
                Else
                    Throw New Exception("The instance must be connected with previous instance!")
                End If
                ' Rotation and matrix go to identity and the offset is laid along X by its Length:
                ' a Length of 5 gives (5,0,0).
                objInstance.QuaternionTransform = New Quaternion(0, 0, 0, 1)
                objInstance.MatrixTrasform.Identity()
                If Not objInstance.Father Is Nothing Then
                    objInstance.Position = New Point3D(objInstance.Position.Length(), 0, 0)
                End If
                ' Later members' positions go through the solver while their scale and size are
                ' frozen; rotation stays free because Elaboration writes it.
                AddHandler objInstance.PositionLink.onBeforeValueChange, AddressOf PositionLink_onBeforeValueChange
                AddHandler objInstance.ScaleLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange
                AddHandler objInstance.SizeLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange
            Else
                ' Root moves are observed after they happen, so they are never vetoed.
                AddHandler objInstance.PositionLink.onValueChanged, AddressOf Father_onValueChanged
            End If
        End Sub
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Clear removes every member through here too, so a member that leaves the chain is no
        ''' longer blocked or re-solved by it.
        ''' </summary>
        Public Overrides Sub Remove(ByRef objElement As N3DElement.BaseElement)
            ' All four handlers are detached whether the member was the root or a later link.
            Dim objInstance As BaseInstance = CType(objElement, BaseInstance)
            RemoveHandler objInstance.PositionLink.onBeforeValueChange, AddressOf PositionLink_onBeforeValueChange
            RemoveHandler objInstance.ScaleLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange
            RemoveHandler objInstance.SizeLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange
            RemoveHandler objInstance.PositionLink.onValueChanged, AddressOf Father_onValueChanged
            MyBase.Remove(objElement)
        End Sub
#End Region

#Region "Class Events"
        ''' <summary>
        ''' Finds the member whose link raised the event by comparing each PositionLink with Source,
        ''' scanning from index 1.
        ''' </summary>
        Private Sub PositionLink_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D)
            Dim bFound As Boolean
            Dim i As Integer
            Dim objInstance As BaseInstance = Nothing
            Dim effectorPosition As Point3D
            i = 0
            bFound = False
            For i = 1 To m_colElement.Count
                objInstance = CType(m_colElement(i), BaseInstance)
                If objInstance.PositionLink.Equals(Source) Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound Then
                ' Only the last member may move: its requested position goes through its hierarchy
                ' transform to become the target, and NewValue is left as asked. Any other
                ' member's change is undone.
                If i = Count Then
                    effectorPosition = objInstance.HierarchyTransform.TransformOnlyChild.VertexMultiply(NewValue)
                    Elaboration(i, effectorPosition)
                Else
                    NewValue = OldValue
                End If
            End If
        End Sub

        ''' <summary>
        ''' Re-solves with the last member's current absolute position as the target; with one
        ''' member Elaboration returns at once.
        ''' </summary>
        Private Sub Father_onValueChanged()
            Dim lastInstance As BaseInstance = CType(m_colElement(m_colElement.Count), BaseInstance)
            Elaboration(m_colElement.Count, lastInstance.Get_AbsolutePosition())
        End Sub

        Private Sub BlockAll_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D)
            NewValue = OldValue
        End Sub
#End Region

#Region "Private Methods"
        ''' <summary>
        ''' EFFECTOR_POS is the 1-based index of the end member and endPos the target. Each pass
        ''' turns one earlier member about Z toward the target, stepping back and wrapping: with
        ''' EFFECTOR_POS 4 the order is 3, 2, 1, 3, 2, 1.
        ''' </summary>
        Private Sub Elaboration(ByVal EFFECTOR_POS As Integer, ByVal endPos As Point3D)
            Dim cosAngle As Single
            Dim crossResult, curEnd, curVector, targetPos As Point3D
            If EFFECTOR_POS < 2 Then Exit Sub
            Dim link As Integer = EFFECTOR_POS - 1
            Dim rootPos, targetVector As Point3D
            Dim tries As Integer = 0
            Do
                rootPos = CType(m_colElement(link), BaseInstance).Get_AbsolutePosition()
                curEnd = CType(m_colElement(EFFECTOR_POS), BaseInstance).Get_AbsolutePosition()
                targetPos = endPos
                ' Within 1 unit counts as reached; nothing turns and the loop ends.
                If Point3D.Distance(curEnd, targetPos) > 1 Then
                    curVector = curEnd - rootPos
                    ' Z is zeroed on both vectors so the angle measured is only the XY one that a
                    ' Z rotation can change.
                    curVector.set_Values(curVector.X, curVector.Y, 0)
                    targetVector = endPos - rootPos
                    targetVector.set_Values(targetVector.X, targetVector.Y, 0)
                    curVector.Normalize()
                    targetVector.Normalize()
                    cosAngle = targetVector.DOT(curVector)
                    If cosAngle < 0.99999 Then
                        crossResult = targetVector * curVector
                        ' Acos gives radians in 0 to pi; modCommons.Degree converts the result
                        ' before it is applied to Rotation.Z.
                        Dim turnAngle As Single = CSng(Math.Acos(cosAngle))
                        Dim turnDegree As Single = modCommons.Degree(turnAngle)
                        ' The sign of the Z of targetVector * curVector picks the turn direction.
                        If crossResult.Z < 0 Then
                            Dim newRotation As Point3D = CType(m_colElement(link), BaseInstance).Rotation
                            newRotation.Z = newRotation.Z - turnDegree
                            ' Wraps below zero: Rotation.Z 10 turned by 30 gives -20, stored as
                            ' 340.
                            If newRotation.Z < 0 Then
                                newRotation.Z = 360 + newRotation.Z
                            End If
                            CType(m_colElement(link), BaseInstance).Rotation = newRotation
                        Else
                            Dim newRotation As Point3D = CType(m_colElement(link), BaseInstance).Rotation
                            newRotation.Z = newRotation.Z + turnDegree
                            ' Wraps above 360: 350 plus 30 gives 380, stored as 20; exactly 360 is
                            ' kept.
                            If newRotation.Z > 360 Then
                                newRotation.Z = newRotation.Z - 360
                            End If
                            CType(m_colElement(link), BaseInstance).Rotation = newRotation
                        End If
                    End If
                    link -= 1
                    If link <= 0 Then
                        link = EFFECTOR_POS - 1
                    End If
                End If
                ' At most 100 passes; curEnd in the exit test is the end position read before this
                ' pass's turn.
                tries += 1
            Loop While tries < 100 And Point3D.Distance(curEnd, targetPos) > 1
        End Sub
#End Region

    End Class

End Namespace
