' Records undoable changes as a linear history and replays it backward or forward. Elements
' derived from Undo capture their state through PushUndo and bracket each change with
' PushActionStart and PushActionEnd, which forward to the shared manager in g_UndoManager. The
' manager stores the snapshot taken at start as a step's PreviousValue, then asks the same element
' again at the end to fill NextValue. Starts that arrive while a step is open become sub-steps of
' that step. Undo and Redo walk the steps, hand the stored values back to elements through
' UndoValue.PopUndo, and hold the lock so that restoring state records nothing new.
Imports System.ComponentModel
Imports N3Dv1.N3DElement
Namespace N3DUndo
    ''' <summary>
    ''' Base for elements that take part in undo. A subclass overrides PushUndo to return a snapshot
    ''' of its state and PopUndo to restore one. It may also declare its own nested UndoAction enum,
    ''' which UndoValue.PopUndo looks up by type name.
    ''' </summary>
    Public MustInherit Class Undo
        Inherits N3DDispose
        Public Enum UndoAction
            ''' <summary>
            ''' UndoValue.GetEnumType falls back to this enum when a subclass declares none, so in
            ''' that case only the OverrideThis action name passes the IsDefined check in GetPop.
            ''' </summary>
            OverrideThis
        End Enum
        ''' <summary>
        ''' Checked by both PushActionStart overloads and by PushActionEnd; it is True from
        ''' construction.
        ''' </summary>
        Protected m_EnableUndo As Boolean

        Sub New()
            Call Initialize()
        End Sub

        Private Sub Initialize()
            m_EnableUndo = True
        End Sub

        <Browsable(False)> _
        Public Property EnableUndo() As Boolean
            Get
                EnableUndo = m_EnableUndo
            End Get
            Set(ByVal Value As Boolean)
                m_EnableUndo = Value
            End Set
        End Property
        ''' <summary>
        ''' Called by UndoValue.GetPop with the stored snapshot; an override should apply
        ''' r_UndoValue to this element. The base does nothing.
        ''' </summary>
        Friend Overridable Sub PopUndo(ByRef r_UndoValue As UndoValue)
            'This sub will be override on custom control
        End Sub
        ''' <summary>
        ''' The returned snapshot supplies Description, Value, Key and UndoInstances to the
        ''' UndoValue built by GetUndoValue.
        ''' </summary>
        Protected Overridable Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
            'This sub will be override on custom control
            Return Nothing
        End Function
        ''' <summary>
        ''' Wraps the element's current snapshot together with this element and the action;
        ''' assigning the element also records its hash code. Used both at push start, where it
        ''' becomes PreviousValue, and by the manager at push end, where it becomes NextValue.
        ''' </summary>
        Friend Function GetUndoValue(ByVal v_UndoAction As System.Enum) As UndoValue
            Return New UndoValue(Me.PushUndo(v_UndoAction), Me, v_UndoAction)
        End Function

        ''' <summary>
        ''' Returns -1 without recording when undo is off on this element, when there is no manager,
        ''' or when the manager is locked, as it is while Undo or Redo restores state. Otherwise it
        ''' returns the manager's handle, which is -1 for a nested start.
        ''' </summary>
        Public Function PushActionStart(ByVal v_UndoAction As System.Enum) As Integer
            If m_EnableUndo = False Then Return -1
            If N3Dv1.N3DUndo.g_UndoManager Is Nothing Then Return -1
            If N3Dv1.N3DUndo.g_UndoManager.State = UndoManager.StateEnum.Stopping Then Return -1
            Return N3Dv1.N3DUndo.g_UndoManager.PushActionStart(Me.GetUndoValue(v_UndoAction))
        End Function
        ''' <summary>
        ''' The manager re-captures through this overload at push end only when the returned
        ''' snapshot's Key is not empty, because UndoValue takes its Key from the snapshot and not
        ''' from v_Key.
        ''' </summary>
        Protected Overridable Function PushUndo(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As UndoValue
            'This sub will be override on custom control
            Return Nothing
        End Function
        Friend Function GetUndoValue(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As UndoValue
            Return New UndoValue(Me.PushUndo(v_UndoAction, v_Key), Me, v_UndoAction)
        End Function
        ''' <summary>
        ''' Push an instance of element undo to the global register.
        ''' </summary>
        ''' <param name="v_UndoAction">the item undo action enum value</param>
        ''' <param name="v_Key">the item undo key to identify over collection</param>
        ''' <returns>the push start handle to check the end call</returns>
        Public Overridable Function PushActionStart(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As Integer
            If m_EnableUndo = False Then Return -1
            If N3Dv1.N3DUndo.g_UndoManager Is Nothing Then Return -1
            If N3Dv1.N3DUndo.g_UndoManager.State = UndoManager.StateEnum.Stopping Then Return -1
            Return N3Dv1.N3DUndo.g_UndoManager.PushActionStart(Me.GetUndoValue(v_UndoAction, v_Key))
        End Function
        ''' <summary>
        ''' End push the global undo element.
        ''' </summary>
        ''' <param name="v_PushStartHandle">the push start handle to end correctly the current push</param>
        Public Sub PushActionEnd(ByVal v_PushStartHandle As Integer)
            ' Pass the exact handle returned by the matching PushActionStart. Only the outermost
            ' start's handle closes the whole step; -1 closes the innermost open sub-step.
            If m_EnableUndo = False Then Exit Sub
            If N3Dv1.N3DUndo.g_UndoManager Is Nothing Then Exit Sub
            If N3Dv1.N3DUndo.g_UndoManager.State = UndoManager.StateEnum.Stopping Then Exit Sub
            N3Dv1.N3DUndo.g_UndoManager.PushActionEnd(v_PushStartHandle)
        End Sub

    End Class
    ''' <summary>
    ''' Holds the history in a 1-based Collection whose item 1 is a fixed Start step. m_Index is the
    ''' step whose NextValue matches the current state, so any steps above it are redo history.
    ''' </summary>
    Public Class UndoManager
        Inherits N3DDispose
        Implements IEnumerable
        ''' <summary>
        ''' Ready between pushes, Pushing while a step is open, and Stopping while LockPush holds
        ''' the lock. Each push entry point returns early in Stopping.
        ''' </summary>
        Enum StateEnum
            Ready
            Pushing
            Stopping
        End Enum
        ''' <summary>
        ''' Result of SearchDuplicity. Null means at least one of the two Value strings was empty,
        ''' so nothing could be compared.
        ''' </summary>
        Private Enum DuplicityEnum
            [True]
            [False]
            Null
        End Enum
        Protected m_colUndoStep As Collection
        ''' <summary>
        ''' Position of the current step in m_colUndoStep, set to 1 by Initialize. Undo lowers it
        ''' and Redo raises it without removing steps; only a new push truncates the steps above it.
        ''' </summary>
        Protected m_Index As Integer
        Private m_State As StateEnum = StateEnum.Ready 'Ready; Pushing; Stopping
        Private m_NoDuplicatedValues As Boolean = False
        ''' <summary>
        ''' -1 means no push is open. The outermost start raises it to 0, and each nested start sets
        ''' it to the sub-step count, so GetActualElement picks SubSteps(counter - 1).
        ''' </summary>
        Private m_CountSubElement As Integer = -1 '0 = First element but no subvalues; 1 ... = Secondary element, index of subvalue position
        ''' <summary>
        ''' Random handle of the outermost open push; PushActionEnd compares against it to know when
        ''' the whole step is finished.
        ''' </summary>
        Private m_iPushHandle As Integer = -1
        ''' <summary>
        ''' Handle of the current lock; UnLockPush releases the lock only when given this value.
        ''' </summary>
        Private m_iLockPushHandle As Integer = -1

        ''' <summary>
        ''' Raised by Undo and Redo after a main step's value is restored. It carries the element
        ''' and the actions that PopUndo applied.
        ''' </summary>
        Public Event onPopUndo(ByVal v_UndoObj As Undo, ByVal v_UndoEnums As List(Of UndoValue.PopUndoType))
        Public Event onStepsListUpdated()

        Public Sub New()
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Leaves exactly one step: a Start step with a description and no element. Undo clamps its
        ''' target so this step is never undone, and GetNextUndoValue skips it because its
        ''' PreviousValue has no UndoObject. Exceptions here are swallowed.
        ''' </summary>
        Private Sub Initialize()
            Try
                If m_colUndoStep Is Nothing Then
                    m_colUndoStep = New Collection
                Else
                    ' Removes items from the front until the collection is empty.
                    Do While m_colUndoStep.Count > 0
                        Me.Remove(1)
                    Loop
                End If
                Dim objUV As New UndoValue("Start")
                Dim objUS As New UndoStep(objUV)
                m_colUndoStep.Add(objUS)
                m_Index = 1
            Catch ex As Exception
            End Try
        End Sub

        Public Overridable Sub Clear()
            Try
                Call Initialize()
                RaiseEvent onStepsListUpdated()
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' On explicit disposal, empties and releases the step collection; the object is marked
        ''' disposed in both paths.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    If m_colUndoStep IsNot Nothing Then
                        m_colUndoStep.Clear()
                        m_colUndoStep = Nothing
                    End If
                End If
            End If
            Me.m_Disposed = True
        End Sub

        Default ReadOnly Property Item(ByVal iIndex As Integer) As UndoStep
            Get
                ' Out-of-range indices, including 0, return Nothing rather than throwing.
                If iIndex >= 1 And iIndex <= m_colUndoStep.Count Then
                    Return CType(m_colUndoStep.Item(iIndex), UndoStep)
                Else
                    Return Nothing
                End If

            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_colUndoStep.Count
            End Get
        End Property


        Public ReadOnly Property Index() As Integer
            Get
                Return m_Index
            End Get
        End Property
        Public ReadOnly Property State() As StateEnum
            Get
                Return m_State
            End Get
        End Property
        Public Property NoDuplicatedValues() As Boolean
            Get
                Return m_NoDuplicatedValues
            End Get
            Set(ByVal value As Boolean)
                Me.m_NoDuplicatedValues = value
            End Set
        End Property
        ''' <summary>
        ''' Sets Stopping and returns a random non-negative handle. If the lock is already held it
        ''' returns -1, which cannot match the handle of the current lock, so a nested
        ''' LockPush/UnLockPush pair leaves the outer lock in place.
        ''' </summary>
        Public Function LockPush() As Integer
            If Me.m_State = StateEnum.Stopping Then Return -1
            Me.m_iLockPushHandle = CInt(Rnd() * Integer.MaxValue)
            Me.m_State = StateEnum.Stopping
            Return Me.m_iLockPushHandle
        End Function
        ''' <summary>
        ''' A handle from a different lock is ignored and the state stays Stopping.
        ''' </summary>
        Public Sub UnLockPush(ByVal v_LockPushHandle As Integer)
            If v_LockPushHandle = Me.m_iLockPushHandle Then
                Me.m_State = StateEnum.Ready
            End If
        End Sub
        ''' <summary>
        ''' Opens a new step or, if one is already open, a sub-step of the step at m_Index. Only the
        ''' outermost call gets a real handle; nested calls get -1.
        ''' </summary>
        Public Function PushActionStart(ByRef objElement As UndoValue) As Integer
            If Me.m_State = StateEnum.Stopping Then Return -1
            Me.m_State = StateEnum.Pushing
            'When this subvalue counter don't is 0 is because a another nested PushStart is executed and is the second or subsequent one
            Me.m_CountSubElement += 1
            Dim iResult As Integer
            ' A counter of 0 means this is the outermost start.
            If Me.m_CountSubElement = 0 Then
                Me.m_iPushHandle = CInt(Rnd() * Integer.MaxValue)
                iResult = Me.m_iPushHandle
            Else
                iResult = -1
            End If
            'Remove actual subsequent elements
            Do While Me.m_Index < Me.m_colUndoStep.Count
                ' Recording after an Undo drops the redo history. For example, with 6 steps and
                ' m_Index 3, steps 6, 5 and 4 are removed before the new step is added.
                Me.Remove(Me.m_colUndoStep.Count)
            Loop
            Dim objUS As UndoStep
            ' Nested start: the new sub-step is appended to the open step and the counter points
            ' at it. For example, the second nested start inside a step sets the counter to 2.
            If Me.m_CountSubElement > 0 Then
                Dim objUSS As New UndoStep(objElement)
                objUS = CType(Me.m_colUndoStep.Item(Me.m_Index), UndoStep)
                objUS.SubSteps.Add(objUSS)
                Me.m_CountSubElement = objUS.SubSteps.Count
            Else
                Dim objUSS As New UndoStep(objElement)
                ' Outermost start: a new main step is created whose PreviousValue is objElement,
                ' and m_Index then moves to it.
                Me.m_colUndoStep.Add(objUSS)
            End If
            'Update the Index
            Me.m_Index = Me.m_colUndoStep.Count
            Return iResult
        End Function

        ''' <summary>
        ''' Closes the innermost open element by asking its element again for its state and storing
        ''' that as NextValue. For the outermost handle it first resets the counter to -1 so the
        ''' main step is the one filled. It then may drop a step that changed nothing and returns to
        ''' Ready.
        ''' </summary>
        Public Sub PushActionEnd(ByVal v_PushStartHandle As Integer)
            If Me.m_State = StateEnum.Stopping Then Exit Sub
            If v_PushStartHandle = Me.m_iPushHandle Then
                Me.m_CountSubElement = -1
            End If
            ' The lock is held while capturing so that any PushActionStart calls made inside the
            ' element's PushUndo are not recorded.
            Dim iLPH As Integer = Me.LockPush
            Try
                'Get the next value
                Me.GetNextUndoValue()
            Finally
                Me.UnLockPush(iLPH)

                'Restart when countersubelement is 0 or push handle is primary
                If v_PushStartHandle = Me.m_iPushHandle Then
                    ' The main pair decides unless it matches or cannot be compared; in those
                    ' cases the sub-step pairs are compared in order, stopping at the first that
                    ' differs. The step is removed only if the last pair compared matched. For
                    ' example, equal main values with no sub-steps remove the step, while equal
                    ' main values with one differing sub-step keep it.
                    If Me.m_NoDuplicatedValues Then
                        Dim objUS As UndoStep = CType(m_colUndoStep.Item(Me.m_Index), UndoStep)
                        Dim objPreviousValue As UndoValue = objUS.PreviousValue
                        Dim objNextValue As UndoValue = objUS.NextValue
                        Dim iDB As DuplicityEnum = DuplicityEnum.Null
                        iDB = SearchDuplicity(objPreviousValue, objNextValue)
                        If iDB <> DuplicityEnum.False Then
                            'Second chance to found duplicated values
                            For Each objUSS As UndoStep In objUS.SubSteps
                                iDB = SearchDuplicity(objUSS.PreviousValue, objUSS.NextValue)
                                If iDB = DuplicityEnum.False Then
                                    Exit For
                                End If
                            Next

                        End If
                        If iDB = DuplicityEnum.True Then
                            'If find the same value, remove this UndoStep
                            Me.Remove(Me.m_Index)
                            ' The removed step was the newest, so the index steps back to keep
                            ' pointing at the current state.
                            Me.m_Index -= 1
                        End If
                    End If

                    Me.m_State = StateEnum.Ready
                    Me.m_CountSubElement = -1
                    RaiseEvent onStepsListUpdated()
                Else
                    'Decrease counter of next pushactionend
                    If Me.m_CountSubElement >= 0 Then Me.m_CountSubElement -= 1
                    ' Skip sub-steps already closed so the counter points to the innermost open one.
                    If Me.m_CountSubElement > 0 Then
                        ' Example: sub-steps A and B opened in order give a counter of 2. Ending B
                        ' leaves 1, and because A is still open the loop stops there. If A had
                        ' been closed before B began, its filled NextValue makes the loop lower
                        ' the counter to 0.
                        Dim objCurUS As UndoStep = CType(m_colUndoStep.Item(Me.m_Index), UndoStep)
                        Do While Me.m_CountSubElement > 0 AndAlso objCurUS.SubSteps(Me.m_CountSubElement - 1).NextValue.UndoObject IsNot Nothing
                            Me.m_CountSubElement -= 1
                        Loop
                    End If
                End If

            End Try

        End Sub
        ''' <summary>
        ''' Undoes back to a target step. With no argument only the current step is undone; Undo(n)
        ''' undoes every step above n so that n becomes current. Steps are undone newest first.
        ''' Within each step, the sub-steps are undone in reverse order before the main value, each
        ''' by replaying its PreviousValue.
        ''' </summary>
        Public Sub Undo(Optional ByVal Index As Integer = 0)
            Dim iLPH As Integer = Me.LockPush
            Try
                If Index = 0 Then
                    Index = m_Index
                Else
                    Index += 1
                End If
                If Index < 1 Then Exit Sub
                ' Item 1 is the Start step and is never undone. At m_Index 1 the target becomes 2,
                ' which exceeds m_Index, so nothing happens.
                If Index = 1 Then Index = 2
                If Index > m_Index Then Exit Sub
                ' Example: with m_Index 5, Undo(3) gives Index 4, so steps 5 and 4 are undone and
                ' m_Index becomes 3.
                For ic As Integer = m_Index To Index Step -1
                    Dim objUS As UndoStep = CType(m_colUndoStep.Item(ic), UndoStep)
                    Dim objPreviousValue As UndoValue = objUS.PreviousValue
                    For [iS] As Integer = objUS.SubSteps.Count - 1 To 0 Step -1
                        'Secondary element undo
                        Dim objUSS As UndoStep = objUS.SubSteps([iS])
                        Dim objSPreviousValue As UndoValue = objUSS.PreviousValue
                        Dim objNextValue As UndoValue = objUSS.NextValue
                        objSPreviousValue.PopUndo()
                        ' After replaying, any references in the history that still hold an old
                        ' instance's hash are moved to the instance now in use.
                        Call Me.UpdUIHashCode(objSPreviousValue, objNextValue)
                    Next
                    'PopUndo action
                    Dim objNext As UndoValue = objUS.NextValue
                    Dim colUEs As List(Of UndoValue.PopUndoType) = objPreviousValue.PopUndo()
                    Call Me.UpdUIHashCode(objPreviousValue, objNext)
                    ' PopUndo returns Nothing when no UndoAction enum is found for the element,
                    ' and in that case no event is raised.
                    If colUEs IsNot Nothing Then
                        RaiseEvent onPopUndo(objPreviousValue.UndoObject, colUEs)
                    End If
                Next
                m_Index = Index - 1
            Finally
                ' Exit Sub paths inside the Try still reach this block, so the list event is
                ' raised and the lock released even when nothing was undone.
                RaiseEvent onStepsListUpdated()
                Me.UnLockPush(iLPH)
            End Try

        End Sub
        ''' <summary>
        ''' Redoes forward to a target step by replaying NextValue, the main value first and then
        ''' the sub-steps in order. A step or sub-step whose NextValue has no element, because it
        ''' was never filled at push end, is skipped.
        ''' </summary>
        Public Sub Redo(Optional ByVal Index As Integer = 0)
            Dim iLPH As Integer = Me.LockPush
            Try
                If Index = 0 Then
                    Index = m_Index
                Else
                    Index -= 1
                End If
                ' Example: with m_Index 3 and 6 steps, Redo() redoes step 4. Redo(6) gives 5,
                ' which is accepted and becomes 6, so steps 4 to 6 are redone. Redo(7) gives 6,
                ' which is not below Count, so nothing happens.
                If Index < m_Index Or Index >= m_colUndoStep.Count Then Exit Sub
                Index += 1
                For ic As Integer = m_Index + 1 To Index
                    Dim objUS As UndoStep = CType(m_colUndoStep.Item(ic), UndoStep)
                    Dim objNextValue As UndoValue = objUS.NextValue
                    Dim objPreviousValue As UndoValue = objUS.PreviousValue
                    If objNextValue.UndoObject IsNot Nothing Then
                        Dim colUEs As List(Of UndoValue.PopUndoType) = objNextValue.PopUndo()
                        Call Me.UpdUIHashCode(objNextValue, objPreviousValue)
                        For [iS] As Integer = 0 To objUS.SubSteps.Count - 1
                            Dim objUSS As UndoStep = objUS.SubSteps([iS])
                            'Secondary element Redo
                            Dim objSNextValue As UndoValue = objUSS.NextValue
                            objPreviousValue = objUSS.PreviousValue
                            If objSNextValue.UndoObject IsNot Nothing Then
                                objSNextValue.PopUndo()
                                Call Me.UpdUIHashCode(objSNextValue, objPreviousValue)
                            End If
                        Next
                        If colUEs IsNot Nothing Then
                            RaiseEvent onPopUndo(objNextValue.UndoObject, colUEs)
                        End If
                    End If
                Next
                m_Index = Index
            Finally
                RaiseEvent onStepsListUpdated()
                Call Me.UnLockPush(iLPH)
            End Try

        End Sub
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return m_colUndoStep.GetEnumerator
        End Function

        ''' <summary>
        ''' Returns the element that the innermost open push refers to: the sub-step at counter - 1
        ''' when the counter is positive, otherwise the step at m_Index.
        ''' </summary>
        Private Function GetActualElement() As UndoStep
            Dim objResult As UndoStep = Nothing
            Dim objUS As UndoStep = CType(m_colUndoStep.Item(Me.m_Index), UndoStep)
            If Me.m_CountSubElement > 0 Then
                objResult = objUS.SubSteps(Me.m_CountSubElement - 1)
            Else
                objResult = objUS
            End If
            Return objResult
        End Function

        ''' <summary>
        ''' Compares the Value strings of a before/after pair. The result is True when they are
        ''' equal, False when they differ, and Null when either one is empty.
        ''' </summary>
        Private Function SearchDuplicity(ByVal v_PrevUndo As UndoValue, ByVal v_NextUndo As UndoValue) As DuplicityEnum
            If v_PrevUndo.Value <> "" And v_NextUndo.Value <> "" Then
                If v_PrevUndo.Value = v_NextUndo.Value Then
                    Return DuplicityEnum.True
                End If
                Return DuplicityEnum.False
            End If
            Return DuplicityEnum.Null
        End Function
        ''' <summary>
        ''' Fills NextValue of the current element only once. It is skipped if NextValue already has
        ''' an element, or if PreviousValue has none, as with the Start step. The keyed GetUndoValue
        ''' is used when the recorded snapshot carries a Key.
        ''' </summary>
        Private Sub GetNextUndoValue()
            If Me.m_Index > 0 And Me.m_Index <= Me.m_colUndoStep.Count Then
                Dim objUS As UndoStep = Me.GetActualElement
                Dim objPrevUndo As UndoValue = objUS.PreviousValue
                If objUS.NextValue.UndoObject Is Nothing And objPrevUndo.UndoObject IsNot Nothing Then
                    Dim objNextUndo As UndoValue
                    If objPrevUndo.Key <> "" Then
                        objNextUndo = objPrevUndo.UndoObject.GetUndoValue(objPrevUndo.ActionEnum, objPrevUndo.Key)
                    Else
                        objNextUndo = objPrevUndo.UndoObject.GetUndoValue(objPrevUndo.ActionEnum)
                    End If

                    objUS.SetNext(objNextUndo)
                    ' The UndoInstances of the fresh snapshot are reconciled here with those
                    ' recorded at push start.
                    Me.UpdUIHashCode(objNextUndo, objPrevUndo)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Update values with the actual objects hash code.
        ''' An undo instance could be disposed and then applies the redo. In this case, the hash code is different but the user interface objects are the same, update it.
        ''' </summary>
        ''' <param name="NewUndoValue">the new undo value that must update latest instances when is necessary.</param>
        ''' <param name="CheckUndoValue">the instances save informations to compare.</param>
        Private Sub UpdUIHashCode(ByRef NewUndoValue As UndoValue, ByRef CheckUndoValue As UndoValue)
            ' Pairs instances by position, so entry ui of NewUndoValue.UndoInstances must
            ' correspond to entry ui of CheckUndoValue's; a hash of 0 means no instance. If both
            ' sides have a hash and the hashes differ, every step and sub-step reference carrying
            ' the old hash is pointed at the new instance. If only the old side has a hash, the
            ' new entry inherits it.
            For ui As Integer = 1 To CheckUndoValue.UndoInstances.Count
                Dim objCurUI As UndoInstance = CType(CheckUndoValue.UndoInstances(ui), UndoInstance)
                If objCurUI.HashCode > 0 Then
                    Dim objNewUI As UndoInstance = CType(NewUndoValue.UndoInstances(ui), UndoInstance)
                    If objNewUI.HashCode > 0 Then
                        If objCurUI.HashCode <> objNewUI.HashCode Then
                            Dim iTestHashCode As Integer = objCurUI.HashCode
                            'The hashcode are diffent, update simple undo
                            For Each objUS As UndoStep In m_colUndoStep
                                UpdHashCodeClassObjectByElement(objUS, objNewUI, iTestHashCode)
                                For Each objUSS As UndoStep In objUS.SubSteps
                                    UpdHashCodeClassObjectByElement(objUSS, objNewUI, iTestHashCode)
                                Next
                            Next
                        End If
                    Else
                        objNewUI.SetHashCode(objCurUI.HashCode)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Replaces matching references in both the PreviousValue and the NextValue of one step.
        ''' Assigning UndoObject or Instance recomputes the stored hash from the new object, so
        ''' updated entries no longer match the old hash.
        ''' </summary>
        Private Sub UpdHashCodeClassObjectByElement(ByRef objEle As UndoStep, ByRef v_NewUI As UndoInstance, ByVal v_TestHashCode As Integer)
            'PreviousInstance
            If objEle.PreviousValue.HashCode = v_TestHashCode Then
                'Update the hashcode by the new one
                objEle.PreviousValue.UndoObject = v_NewUI.Instance
            End If
            For Each objCurUI As UndoInstance In objEle.PreviousValue.UndoInstances
                If objCurUI.HashCode = v_TestHashCode Then
                    'Update the hashcode by the new one
                    objCurUI.Instance = v_NewUI.Instance
                End If
            Next
            'Nextinstance
            If objEle.NextValue.HashCode = v_TestHashCode Then
                'Update the hashcode by the new one
                objEle.NextValue.UndoObject = v_NewUI.Instance
            End If
            For Each objCurUI As UndoInstance In objEle.NextValue.UndoInstances
                If objCurUI.HashCode = v_TestHashCode Then
                    'Update the hashcode by the new one
                    objCurUI.Instance = v_NewUI.Instance
                End If
            Next

        End Sub

        ''' <summary>
        ''' Collection positions are 1-based, and removing an item shifts the later ones down.
        ''' </summary>
        Private Sub Remove(ByRef Index As Integer)
            m_colUndoStep.Remove(Index)
        End Sub
    End Class
End Namespace
