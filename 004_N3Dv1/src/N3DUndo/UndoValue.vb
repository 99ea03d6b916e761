' Holds one recorded snapshot of an element: its action, key, Value string, description, the
' element and its hash, and related instances. PopUndo restores the snapshot by finding the
' element's nested UndoAction enum, checking that the stored action name belongs to that enum, and
' handing this value back to the element's PopUndo.
Namespace N3DUndo
    Public Class UndoValue
        ''' <summary>
        ''' One applied action and its key, reported through the manager's onPopUndo event.
        ''' </summary>
        Public Structure PopUndoType
            Public UndoEnum As System.Enum
            Public Key As String
            Sub New(ByVal v_UndoEnum As System.Enum, ByVal v_Key As String)
                Me.UndoEnum = v_UndoEnum
                Me.Key = v_Key
            End Sub
        End Structure
        Friend ActionEnum As System.Enum
        Public ReadOnly ActionName As String
        Public Description As String
        Private m_UndoObject As Undo
        ''' <summary>
        ''' Save the hash code to update by other UI
        ''' </summary>
        Private m_HashCode As Integer

        Public Value As String
        Public Key As String
        ''' <summary>
        ''' Save the Other UndoInstance per Action, update with the same UI it
        ''' </summary>
        Private m_UndoInstances As New Collection
        Friend Sub New()
        End Sub
        Friend Sub New(ByVal v_Description As String)
            Me.Description = v_Description
        End Sub
        Friend Sub New(ByVal v_ActionType As Type, ByVal v_ActionName As System.Enum)
            Me.ActionName = [Enum].GetName(v_ActionType, v_ActionName)
        End Sub
        ''' <summary>
        ''' Returns the name of the first public static field that reflection reports for the type,
        ''' or an empty string if there is none.
        ''' </summary>
        Private Function GetName(ByVal enumType As Type) As String
            Dim fields As System.Reflection.FieldInfo() = enumType.GetFields(System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public)
            If fields.Length > 0 Then Return fields(0).Name
            Return ""
        End Function

        ''' <summary>
        ''' Builds the stored value from an element's snapshot. The UndoInstances collection is
        ''' shared with the snapshot rather than copied, and assigning UndoObject also records the
        ''' element's hash.
        ''' </summary>
        Friend Sub New(ByVal v_UndoValue As UndoValue, ByVal v_UndoObject As Undo, ByVal v_ActionEnum As System.Enum)
            Me.ActionEnum = v_ActionEnum
            ' For a defined value, ToString gives the member name, and that name is what GetPop
            ' checks against the element's UndoAction enum.
            Me.ActionName = If(v_ActionEnum IsNot Nothing, v_ActionEnum.ToString(), v_UndoValue.ActionName)
            Me.Description = v_UndoValue.Description
            Me.Value = v_UndoValue.Value
            m_UndoInstances = v_UndoValue.UndoInstances
            Me.Key = v_UndoValue.Key
            Me.UndoObject = v_UndoObject
        End Sub
        Friend Property UndoObject() As Undo
            Get
                Return m_UndoObject
            End Get
            Set(ByVal value As Undo)
                m_UndoObject = value
                If m_UndoObject IsNot Nothing Then
                    m_HashCode = m_UndoObject.GetHashCode()
                Else
                    m_HashCode = 0
                End If
            End Set
        End Property
        ''' <summary>
        ''' the actual element hashcode
        ''' </summary>
        Public ReadOnly Property HashCode() As Integer
            Get
                Return m_HashCode
            End Get
        End Property
        ''' <summary>
        ''' The other hash code element
        ''' </summary>
        Public ReadOnly Property UndoInstances() As Collection
            Get
                Return m_UndoInstances
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when no UndoAction enum is found for the element's type. Otherwise it
        ''' returns a list with one entry when the action name is defined in that enum, and an empty
        ''' list when it is not.
        ''' </summary>
        Friend Function PopUndo() As List(Of PopUndoType)
            Dim ObjUndoActionType As System.Type = Me.GetEnumType(Me.UndoObject.GetType)
            If ObjUndoActionType Is Nothing Then Return Nothing
            Return Me.GetPop(ObjUndoActionType)
        End Function
        Private Function GetPop(ByVal v_UndoActionType As System.Type) As List(Of PopUndoType)
            Dim coll As New List(Of PopUndoType)
            If [Enum].IsDefined(v_UndoActionType, Me.ActionName) Then
                coll.Add(New PopUndoType(Me.ActionEnum, Me.Key))
                Me.UndoObject.PopUndo(Me)
            End If
            Return coll
        End Function
        Private Function GetEnumType(ByVal UndoObjectType As System.Type) As System.Type
            ' Looks for a nested type named UndoAction by appending it to the type's full name
            ' with the CLR nested-type separator, then walks up the base classes. The walk stops
            ' at a type whose direct base is named N3DDispose. Undo itself declares UndoAction, so
            ' a subclass without one resolves to Undo's enum.
            Dim ObjUndoActionType As System.Type = UndoObjectType.Assembly.GetType(UndoObjectType.FullName & "+UndoAction")
            If ObjUndoActionType Is Nothing Then
                If UndoObjectType.BaseType.Name = "N3DDispose" Then
                    Return Nothing
                Else
                    Return GetEnumType(UndoObjectType.BaseType)
                End If
            End If
            Return ObjUndoActionType
        End Function

    End Class
End Namespace
