' Keeps a scene's top-level instances in a keyed Collection, tracks one selected instance and
' records selection changes for undo. Add gives each instance its parent, stores it and re-keys
' its whole child tree through Enumerate. Both Remove overloads deselect first, take the instance
' out and then dispose it. Removal and disposal are tied both ways: Remove raises
' onRemovingInstance around Dispose, and onInstanceBeforeDispose raises m_onInstanceDispose around
' Remove, so each path skips the step the other is already doing. PushUndo stores the selected
' instance's hash code, and PopUndo looks it up again.
Option Strict On
Option Explicit On 
Imports N3Dv1.N3DException
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DEventArgs
Imports N3Dv1.N3DUndo

Namespace N3DInstance
''' <summary>
''' A collection of <see cref="N3Dv1.N3DInstance.BaseInstance">instances</see> of a model.
''' </summary>
Public Class Instances
    Inherits BaseInstances
    Implements IUndo(Of Instances.UndoAction)


#Region "Enumeration"
    ''' <summary>
    ''' Undo Semantic enumeration
    ''' </summary>
    Enum UndoAction
        ''' <summary>
        ''' This is the only undo action; PushUndo and PopUndo both switch on it.
        ''' </summary>
        selectedindex = 1
    End Enum
#End Region


#Region "Delegate declaration"
    Public Delegate Sub onInstanceSelectedEventHandler(ByVal Item As BaseInstance)
#End Region


#Region "Data"
    ''' <summary>
    ''' Either Nothing or an element of this collection, because the setter only stores what
    ''' SearchItem returns.
    ''' </summary>
    Protected m_SelectedItem As BaseInstance
    ''' <summary>
    ''' True only while onInstanceBeforeDispose drives a Remove; it tells Remove that the instance
    ''' is already disposing and must not be disposed again.
    ''' </summary>
    Private m_onInstanceDispose As Boolean
#End Region


#Region "Events"
    Public Event onInstanceSelected As onInstanceSelectedEventHandler
#End Region


#Region "Constructors"
    ''' <summary>
    ''' Create a new collection of instances.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        modNow3D.Initialize()
        Initialize()
    End Sub
    ''' <summary>
    ''' Create a new collection of instances.
    ''' </summary>
    Public Sub New(ByVal v_Parent As Scene)
        MyBase.New()

        m_Parent = v_Parent
        modNow3D.Initialize()
        Initialize()
    End Sub
#End Region


#Region "Destructors"
    ''' <summary>
    ''' Disposes every stored instance before dropping the collection and the parent link; because
    ''' of the m_Disposed check, a second call only reaches the base.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not (m_Disposed) Then
            If disposing Then
                If Not (m_colElement Is Nothing) Then
                    For Each objInstance As BaseInstance In m_colElement
                        objInstance.Dispose()
                    Next
                    m_colElement = Nothing
                End If
            End If

            m_Parent = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub
#End Region


#Region "Operation"
    ''' <summary>
    ''' After the base work, Initialize also removes any remaining elements and drops the selection.
    ''' </summary>
    Public Shadows Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch err As System.Exception
            Throw New Exception(err)
        End Try
    End Sub

    Private Sub Initialize()
        Try
            ' A new Collection is made only when none exists. Otherwise elements are removed one
            ' at a time through Remove, so each one is deselected and disposed, until the count is
            ' zero; index 1 is used because VB Collections are 1-based.
            If m_colElement Is Nothing Then
                m_colElement = New Collection
            Else
                While m_colElement.Count > 0
                    Me.Remove(DirectCast(m_colElement(1), BaseInstance))
                End While
            End If
            ' The selection is dropped directly instead of through SelectedItem, so no undo entry
            ' or event is produced.
            If Not (m_SelectedItem Is Nothing) Then
                m_SelectedItem.Selected = False
                m_SelectedItem = Nothing
            End If

            m_onInstanceDispose = False
        Catch err As System.Exception
            Throw New Exception(err)
        End Try
    End Sub

    ''' <summary>
    ''' Get/set the selected <see cref="N3Dv1.N3DInstance.BaseInstance">instance</see>. Standard property.
    ''' </summary>
    Public Property SelectedItem() As BaseInstance
        Get
            Try
                Return m_SelectedItem
            Catch err As System.Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As BaseInstance)
            ' The start/end pair brackets the change so the undo manager sees the selection as it
            ' was before; PushActionEnd runs on every path, even when nothing changes.
            Dim idx As Integer = PushActionStart(UndoAction.selectedindex)
            Dim objSelect As BaseInstance

            If Not (Value Is Nothing) Then
                ' An instance that cannot be selected leaves the current selection untouched, but
                ' the event below still fires.
                If (Value.CanSelect) Then
                    ' Only an element of this collection can become selected; the caller's
                    ' reference is replaced by the stored element that Equals it.
                    objSelect = Me.SearchItem(Value)
                    If Not (objSelect Is Nothing) Then
                        ' The old selection is released only after the new one accepts
                        ' Selection(True); if it refuses, the previous selection stays.
                        If (objSelect.Selection(True)) Then
                            If Not (m_SelectedItem Is Nothing) AndAlso Not (m_SelectedItem Is objSelect) Then m_SelectedItem.Selection(False)
                            m_SelectedItem = objSelect
                        End If
                    Else
                        ' A value that is not in the collection clears the selection.
                        If Not (m_SelectedItem Is Nothing) Then
                            m_SelectedItem.Selection(False)
                            m_SelectedItem = Nothing
                        End If
                    End If
                End If
            Else
                If Not (m_SelectedItem Is Nothing) Then
                    m_SelectedItem.Selection(False)
                    m_SelectedItem = Nothing
                End If
            End If

            PushActionEnd(idx)
            ' Raised after every assignment with the resulting selection, which may be Nothing.
            RaiseEvent onInstanceSelected(m_SelectedItem)
        End Set
    End Property

#End Region


#Region "Search"
    ''' <summary>
    ''' A linear scan over this collection's enumeration that matches with Equals; it returns the
    ''' stored element, or Nothing when no element matches.
    ''' </summary>
    Private Function SearchItem(ByVal Find As BaseInstance) As BaseInstance
        ' 0. if NOT FINDED --> NOTHING
        For Each objInstance As BaseInstance In Me
            ' 1. if (ItemM is the right item) --> ItemM
            If objInstance.Equals(Find) Then
                Return objInstance
            End If
        Next
        ' 2. --> NOTHING
        Return Nothing
    End Function

    ''' <summary>
    ''' Get the item with key v_Item.
    ''' </summary>
    Public Overloads ReadOnly Property Item(ByVal v_Item As BaseInstance) As BaseInstance
        Get
            Return Me.SearchItem(v_Item)
        End Get
    End Property
    ''' <summary>
    ''' Get the item with HashCode HashCode.
    ''' </summary>
    Public Overloads ReadOnly Property Item(ByVal HashCode As HashCodeType) As BaseElement
        Get
            Return MyBase.Item(HashCode)
        End Get
    End Property

    ''' <summary>
    ''' This instance don't has a full qualificated key, use the Hashcode
    ''' </summary>
    Protected Overloads ReadOnly Property Item(ByVal Key As String) As BaseInstance
        Get
            ' Lookups by key and by index are hidden here and always return Nothing; callers use
            ' the instance or hash code overloads.
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' This instance don't has an index, use the Hashcode
    ''' </summary>
    Protected Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseInstance
        Get
            Return Nothing
        End Get
    End Property
#End Region


#Region "Add instance"
    ''' <summary>
    ''' Add a new <see cref="N3Dv1.N3DInstance.BaseInstance">Instance</see> to the collection.
    ''' </summary>
    Public Overrides Function Add(ByRef objInstance As BaseInstance, Optional ByRef sKey As String = "") As BaseInstance

        ' A Nothing argument raises AddingOjectNullException, which the Catch below rewraps, so
        ' callers receive the project's Exception with that as its cause.
        Try
            ' 0. (AddItem is Null) --> ERROR
            If objInstance Is Nothing Then Throw New AddingOjectNullException

            ' FinishCompute runs and the parent link is set before the base Add stores the
            ' instance.
            objInstance.FinishCompute()
            objInstance.Parent = Me

            MyBase.Add(objInstance, sKey)

            ' The children are re-keyed only after the instance itself is stored.
            Me.AddHierarchy(objInstance)

            ' 4. Return the added instance
            Return objInstance

        Catch err As System.Exception
            Throw New Exception(err)
        End Try

    End Function
    ''' <summary>
    ''' Remove an <see cref="N3Dv1.N3DInstance.BaseInstance">Instance</see> from the collection.
    ''' </summary>
    Public Overloads Sub Remove(ByRef Key As String)
        Dim v_objInstance As BaseInstance

        ' An unknown key does nothing.
        If (m_colElement.Contains(Key)) Then
            ' the item is in the collection
            v_objInstance = DirectCast(m_colElement(Key), BaseInstance)
            ' Deselecting goes through SelectedItem, so an undo entry and the event are produced
            ' before the instance goes away.
            If v_objInstance.Equals(m_SelectedItem) Then Me.SelectedItem = Nothing
            ' onRemovingInstance is raised around Dispose so that onInstanceBeforeDispose, reached
            ' from the disposal, does not call Remove again.
            If Not m_onInstanceDispose Then
                v_objInstance.onRemovingInstance = True
                v_objInstance.Dispose()
                v_objInstance.onRemovingInstance = False
            End If
            ' The element leaves the collection even when the dispose step was skipped.
            m_colElement.Remove(Key)
        End If
    End Sub
    ''' <summary>
    ''' Remove an <see cref="N3Dv1.N3DInstance.BaseInstance">Instance</see> from the collection.
    ''' </summary>
    Public Overloads Sub Remove(ByVal v_objInstance As BaseInstance)
        ' Nothing, or an instance that is not in the collection, ends the call with no change.
        Dim objToRemove As BaseInstance = Me.SearchItem(v_objInstance)
        If objToRemove Is Nothing Then Exit Sub
        If (objToRemove.Equals(m_SelectedItem)) Then Me.SelectedItem = Nothing

        ' Detaches the instance from the top level or from whichever parent's Children holds it,
        ' and only then disposes it.
        Me.SearchItemToRemove(objToRemove)

        If Not m_onInstanceDispose Then
            objToRemove.onRemovingInstance = True
            objToRemove.Dispose()
            objToRemove.onRemovingInstance = False
        End If
    End Sub
    ''' <summary>
    ''' A depth-first search over the top-level elements and then over each one's Children tree. It
    ''' removes by 1-based index and returns at once, so the loop never continues over a shifted
    ''' collection; it returns False when no node Equals Find.
    ''' </summary>
    Private Function SearchItemToRemove(ByVal Find As BaseInstance) As Boolean
        Dim ItemM As BaseInstance = Nothing

        For idx As Integer = 1 To m_colElement.Count
            ' 1. if (ItemM is the right item) --> ItemM
            If (m_colElement(idx).Equals(Find)) Then
                m_colElement.Remove(idx)
                Return True
            ElseIf Me.SearchItemToRemove(DirectCast(m_colElement(idx), BaseInstance), Find) Then
                Return True
            End If

        Next

        ' 2. return FALSE (not fined)
        Return False
    End Function
    ''' <summary>
    ''' The same search one level down: each child of objFather is checked, then the search recurses
    ''' into that child's own Children.
    ''' </summary>
    Private Function SearchItemToRemove(ByVal objFather As BaseInstance, ByVal Find As BaseInstance) As Boolean
        Dim i As Integer

        For i = 1 To objFather.Children.Count
            ' 1. if (ItemM is the right item) --> ItemM
            If (objFather.Children(i).Equals(Find)) Then
                objFather.Children.Remove(i)
                Return True
            ElseIf (Me.SearchItemToRemove(objFather.Children(i), Find)) Then
                Return True
            End If

        Next

        ' 2. return FALSE (not fined)
        Return False

    End Function
    ''' <summary>
    ''' A post-order walk: each child's own subtree is re-keyed first, then the child gets a new key
    ''' from Enumerate and its old/new pair is recorded for UpdateChildrenKeys. With no children the
    ''' array has upper bound -1, so it is empty, and the loop does not run.
    ''' </summary>
    Private Sub AddHierarchy(ByVal v_objInstance As BaseInstance)
        Dim aKey(v_objInstance.Children.Count - 1) As UpdateKey
        Dim cont As Integer = 0

        For Each objInstance As BaseInstance In v_objInstance.Children
            Me.AddHierarchy(objInstance)
            ' 3b. Save the old and the new Key
            aKey(cont).Old = objInstance.Key
            objInstance.Key = Me.Enumerate(objInstance.Key)
            aKey(cont).[New] = objInstance.Key
            cont = cont + 1
        Next

        ' 4. Update the children key
        v_objInstance.Children.UpdateChildrenKeys(aKey)

    End Sub

#End Region

#Region "Destroyed an instance"
    ''' <summary>
    ''' Called for an instance that is disposing. If the disposal did not come from Remove, the
    ''' instance is removed by key with m_onInstanceDispose set, so Remove skips a second Dispose.
    ''' </summary>
    Friend Sub onInstanceBeforeDispose(ByVal objInstance As BaseInstance)
        If Not (objInstance.onRemovingInstance) Then
            Me.m_onInstanceDispose = True
            Me.Remove(objInstance.Key)
            Me.m_onInstanceDispose = False
        End If
    End Sub
#End Region

#Region "Undo Of Action"
    ''' <summary>
    ''' A typed wrapper that passes the enum to the base PushActionStart as System.Enum.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
        Return Me.PushActionStart(CType(v_UndoAction, System.Enum))
    End Function

    ''' <summary>
    ''' Restores a recorded selection. The stored text is a hash code, and "0" means no selection.
    ''' Example: the value "734" is parsed to 734, and the first element whose GetHashCode is 734
    ''' becomes selected; if none matches, the selection is cleared. Assigning SelectedItem runs the
    ''' setter, with its own undo bracketing and event.
    ''' </summary>
    Friend Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
        Dim i As Integer
        Dim objSelectedItem As BaseInstance

        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.selectedindex
                i = Integer.Parse(r_UndoValue.Value)
                objSelectedItem = Nothing

                If i <> 0 Then
                    For Each objInstance As BaseInstance In Me
                        If objInstance.GetHashCode.Equals(i) Then
                            objSelectedItem = objInstance
                            Exit For
                        End If
                    Next
                End If
                Me.SelectedItem = objSelectedItem
        End Select

    End Sub

    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
        Dim r_UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)

        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.selectedindex
                ' Save the SelectedIndex
                If Not (Me.SelectedItem Is Nothing) Then
                    ' Written with g_EngCultureInfo and lower-cased so that PopUndo can read it
                    ' back with Integer.Parse.
                    r_UndoValue.Value = Me.SelectedItem.GetHashCode.ToString(g_EngCultureInfo).ToLower
                Else
                    r_UndoValue.Value = "0"
                End If

                If Not (Me.SelectedItem Is Nothing) Then
                    ' Save a description of SelectItem.Name
                    r_UndoValue.Description = "Selection '" & Me.SelectedItem.Name & "'"
                Else
                    r_UndoValue.Description = "Deselection"
                End If

        End Select

        Return r_UndoValue
    End Function
#End Region

End Class
End Namespace
