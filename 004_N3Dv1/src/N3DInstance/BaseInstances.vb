Imports System
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Namespace N3DInstance
    <Editor(GetType(BaseInstancesEditor), GetType(UITypeEditor)), _
        TypeConverter(GetType(BaseInstancesConverter))> _
Public Class BaseInstances
    Inherits N3DElement.BaseElements

    Friend Structure UpdateKey
        Public [New] As String
        Public Old As String
    End Structure

    ''' <summary>
    ''' Walks the collection depth-first in pre-order: each top-level instance, then its children
    ''' and their children, before the next top-level instance. With a search type set, only
    ''' matching instances are returned, but the children of skipped ones are still walked.
    ''' </summary>
    Private Class N3DInstancesEnumerator
        Implements System.Collections.IEnumerator
        ''' <summary>
        ''' One stack frame. Level 0 frames have no Instance and hold the 1-based position in the
        ''' top-level collection. Frames with Level above 0 hold an instance and the 1-based index
        ''' of its next child to visit.
        ''' </summary>
        Private Structure InstanceStack
            Public Instance As BaseInstance
            Public Index As Int32
            Public Level As Int32

            Public Sub New(ByVal v_Instance As BaseInstance, ByVal v_Index As Int32, ByVal v_Level As Int32)
                Instance = v_Instance
                Index = v_Index
                Level = v_Level
            End Sub
        End Structure

        Private m_BaseInstances As BaseInstances
        Private m_SearchType As Type
        Private m_CurrentInstance As BaseInstance
        Private m_InstanceStack As New Generic.Stack(Of InstanceStack)
        ''' <summary>
        ''' Inizializza N3DInstancesEnumerator per effettuare un ciclo di
        ''' valori di BaseInstances.
        ''' </summary>
        Public Sub New(ByVal BaseInstances As BaseInstances)
            m_BaseInstances = BaseInstances
            m_SearchType = Nothing
            Reset()
        End Sub

        ''' <summary>
        ''' Inizializza N3DInstancesEnumerator per effettuare un ciclo di
        ''' valori di BaseInstances di tipo SearchType.
        ''' </summary>
        Public Sub New(ByVal BaseInstances As BaseInstances, ByVal SearchType As Type)
            m_BaseInstances = BaseInstances
            m_SearchType = SearchType
            Reset()
        End Sub

        ''' <summary>
        ''' Ritorna il valore corrente del ciclo
        ''' </summary>
        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return m_CurrentInstance
            End Get
        End Property

        ''' <summary>
        ''' Dichiara che il ciclo è iniziato e sposta l'indicatore di numerazione
        ''' sull'elemento successivo. Al termine degli elementi viene rimosso l'indicatore
        ''' secondario.
        ''' </summary>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Dim iIndex As Int32
            Dim iCount As Int32
            Dim ILevel As Int32
            Dim objParent As BaseInstance
            Dim objInstance As BaseInstance
            Dim vStack As InstanceStack
SearchNext:
            ' An empty stack means a fresh start, either after Reset or on the first call.
            If m_InstanceStack.Count = 0 Then
                ' Enumerator di 1° livello
                If m_BaseInstances.Count > 0 Then
                    ' Aggiungo il riferimento Nothing (padre) per accedere agli indici
                    m_InstanceStack.Push(New InstanceStack(Nothing, 1, 0))
                    ' The collection is 1-based, so the first element is at 1. The frame pushed
                    ' below has Index 1, so that element's children are walked next.
                    m_CurrentInstance = CType(m_BaseInstances.m_colElement.Item(1), BaseInstance)
                    ' Aggiungo il riferimento corrente per accedere ai figli
                    m_InstanceStack.Push(New InstanceStack(m_CurrentInstance, 1, 1))
                    If SearchBaseType(m_CurrentInstance.GetType, m_SearchType) Then
                        Return True
                    Else
                        ' A non-matching instance is skipped by searching again from the top,
                        ' without nesting a call.
                        GoTo SearchNext
                    End If
                Else
                    ' Nullo
                    Return False
                End If
            End If
            ' Enumerator di n° livello
            Do
                ' Se l'indicatore del lavello più interno è minore o uguale al numero di 
                ' elementi restanti allora procedi con l'acquisizione dell'elemento successivo.

                ' Rileggi i valori dell'ultima pila (avevi almeno la pila con Nothing o un altra)
                vStack = m_InstanceStack.Pop
                iIndex = vStack.Index
                objParent = vStack.Instance
                ILevel = vStack.Level
                If objParent IsNot Nothing Then
                    iCount = objParent.Children.Count
                Else
                    iCount = 0
                End If
            Loop Until iIndex <= m_BaseInstances.m_colElement.Count And _
                        ILevel = 0 Or _
                        iIndex <= iCount And _
                        ILevel > 0 Or _
                        m_InstanceStack.Count = 0
            If iIndex <= m_BaseInstances.m_colElement.Count And ILevel < 0 Or _
                    iIndex <= iCount And ILevel > 0 Or iCount = 0 Then
                ' In questo caso l'istanza potrebbe avere dei figli new.
                If iIndex <= iCount Then
                    ' Gli indici delle variabili pila sono cambiati
                    m_InstanceStack.Push(vStack)
                Else
                    ' Passa alla variabile successiva
                    iIndex += 1
                    If iIndex <= m_BaseInstances.m_colElement.Count Then
                        ' Aggiungo il riferimento Nothing (padre) per accedere agli indici
                        m_InstanceStack.Push(New InstanceStack(Nothing, iIndex, 0))
                        ' Adesso sostituisci il valore corrente
                        m_CurrentInstance = CType(m_BaseInstances.m_colElement.Item(iIndex), BaseInstance)
                        ' Aggiungo il riferimento corrente per accedere ai figli
                        m_InstanceStack.Push(New InstanceStack(m_CurrentInstance, 1, 1))
                        If SearchBaseType(m_CurrentInstance.GetType, m_SearchType) Then
                            Return True
                        Else
                            GoTo SearchNext
                        End If
                    Else
                        ' Se la pila è terminata allora ritorna falso.
                        Return False
                    End If
                End If
            Else
                Return False
            End If

            ' Scansione dei figli primari
            If iIndex <= objParent.Children.Count Then
                ' Only the first iteration ever runs, because every path returns. The loop just
                ' picks the child at iIndex.
                For I As Int32 = iIndex To objParent.Children.Count
                    objInstance = objParent.Children.Item(I)
                    If ILevel > 0 Then
                        ' Incrementa di 1 l'indice corrente in pila
                        vStack = m_InstanceStack.Pop
                        ' Stores the next sibling's index in the parent frame before the child
                        ' frame is pushed. The next call then resumes at sibling I + 1 once this
                        ' child's subtree is done.
                        vStack.Index = I + 1
                        m_InstanceStack.Push(vStack)
                    End If
                    ' Aggiungi il riferimento corrente per accedere ai figli
                    Dim objParentNew As BaseInstance
                    objParentNew = objInstance
                    m_InstanceStack.Push(New InstanceStack(objInstance, 1, ILevel + 1))
                    ' Adesso sostituisci il valore corrente con quello del figlio 
                    ' in modo tale che l'indice sia preso da questa istanza.
                    m_CurrentInstance = objParentNew
                    If SearchBaseType(objParentNew.GetType, m_SearchType) Then
                        Return True
                    Else
                        ' Procedi in automatico con la verifica se l'istanza figlio possiede
                        ' a sua volta un figlio che soddisfi la ricerca.
                        GoTo SearchNext
                    End If
                Next
            End If

            ' Se non hai ancora trovato nessuna variabile, 
            ' elimina la precedente variabile di pila e prosegui col successivo
            ' elemento in pila.
            m_InstanceStack.Pop()
            GoTo SearchNext
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            ' Current points at the first element again. The stack is emptied, so the next
            ' MoveNext starts over from the top.
            If m_BaseInstances.m_colElement.Count >= 1 Then
                m_CurrentInstance = CType(m_BaseInstances.m_colElement.Item(1), BaseInstance)
            Else
                m_CurrentInstance = Nothing
            End If
            m_InstanceStack.Clear()
        End Sub

        ''' <summary>
        ''' A Nothing search matches every type. The base-type checks run before the equality test,
        ''' so a type whose direct base is in a System. or Microsoft. namespace never matches, not
        ''' even itself.
        ''' </summary>
        Private Function SearchBaseType(ByRef myType As Type, ByVal Search As Type) As Boolean
            If Search Is Nothing Then Return True
            If myType Is Nothing Then Return False
            If myType.BaseType Is Nothing Then Return False
            If myType.BaseType.FullName.StartsWith("System.") Then Return False
            If myType.BaseType.FullName.StartsWith("Microsoft.") Then Return False
            If myType.Equals(Search) Then Return True
            If myType.BaseType.Equals(Search) Then Return True
            Return SearchBaseType(myType.BaseType, Search)
        End Function
    End Class

    ''' <summary>
    ''' A new enumerator is created on each GetEnumerator call, so nested For Each loops over the
    ''' same collection keep separate state.
    ''' </summary>
    Private m_InstancesEnumerator As N3DInstancesEnumerator
    ''' <summary>
    ''' True makes For Each walk nested children and turns on recursive key lookup. False enumerates
    ''' only the flat collection.
    ''' </summary>
    Protected m_RicorsiveEnumerator As Boolean
    Private m_ChildType As Type
    ''' <summary>
    ''' True for a filtered view built by GetCollectionByType. Such a view shares the father's
    ''' m_colElement and forwards writes and key lookups to the father.
    ''' </summary>
    Private m_ChildInstances As Boolean
    ''' <summary>
    ''' Questa proprietà se contiene valori indica che la collection è
    ''' della classe Children (proprietà Statement.Children sottoposta) in 
    ''' cui il padre è instanza e che non è vero che tutti gli elementi che
    ''' vi appartengano siano figli di questa collezione.
    ''' </summary>
    Private m_InstancesFather As BaseInstances

#Region " New "

    Public Sub New()
        ' Ripristina le risorse dello schema della classe N3Dv1 se non inizializzata
        modNow3D.Initialize()
        m_ChildType = Nothing
        m_ChildInstances = False
        Initialize()
    End Sub

    Public Sub New(ByVal v_Parent As Scene)
        modNow3D.Initialize()
        m_Parent = v_Parent
        m_ChildType = Nothing
        m_ChildInstances = False
        Initialize()
    End Sub

    Public Sub New(ByVal v_Type As Type, ByVal v_FatherInstances As BaseInstances)
        modNow3D.Initialize()
        Try
            If SearchBaseType(v_Type, GetType(N3DElement.BaseElement)) = False Then
                Throw New N3DException.Exception(New Exception("Tipo non consentito!"))
            End If
            m_ChildType = v_Type
            m_InstancesFather = v_FatherInstances
            ' The view keeps no elements of its own. It shares the father's collection and Parent.
            m_colElement = v_FatherInstances.m_colElement
            m_Parent = v_FatherInstances.m_Parent
            m_ChildInstances = True
            Initialize()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region
#Region " Constructor "

    Private Sub Initialize()
        Try
            If m_ChildType IsNot Nothing Then
                m_InstancesEnumerator = New N3DInstancesEnumerator(m_InstancesFather, m_ChildType)
            Else
                m_InstancesEnumerator = New N3DInstancesEnumerator(Me)
            End If
            ' Clear calls this again, so recursive enumeration is back on after every Clear.
            m_RicorsiveEnumerator = True
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

#End Region
#Region " Public colectione reinitializer "

    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

#End Region
#Region " Dispose "

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                ' A view only borrows the father's collection. The reference is dropped first so
                ' that MyBase.Dispose runs without it.
                If m_ChildInstances Then
                    m_colElement = Nothing
                End If
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region
#Region " Public Property "

    ''' <summary>
    ''' Ritorna la chiave BaseElement partendo dalla chiave strKey di BaseElement
    ''' contenuta in Me.Items.  Se non la trova allora cerca tra i figli BaseElement 
    ''' ricorsivamente (RicorsiveEnumerator = True).
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal strKey As String) As BaseInstance
        Get
            ' Verifica se è un collezione delle istanze figlio
            If m_ChildInstances Then
                ' The key lookup on a view goes to the father, so the result is not filtered by
                ' the view's type.
                Return m_InstancesFather.Item(strKey)
            End If
            ' Verifica se è presente la chiave nella collection
            If m_colElement.Contains(strKey) Then
                Return CType(m_colElement.Item(strKey), BaseInstance)
                ' Verifica ricorsiva di chiave di 1°livello in elementi figli
            ElseIf m_RicorsiveEnumerator Then
                Dim objInstance As BaseInstance
                Dim objResult As BaseInstance
                ' This For Each uses the collection's own flat enumerator. The recursion is done
                ' by SearchItem, depth-first, with the first match winning.
                For Each objInstance In m_colElement
                    objResult = SearchItem(objInstance, strKey)
                    If objResult IsNot Nothing Then
                        Return objResult
                    End If
                Next
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Ricerca ricorsivamente tra i figli di objFather l'istanza con chiave strKey.
    ''' </summary>
    Private Function SearchItem(ByVal objFather As BaseInstance, ByVal strKey As String) As BaseInstance
        If objFather.Children.Contains(strKey) Then
            Return objFather.Children.Item(strKey)
        End If
        Dim objInstance As BaseInstance
        Dim objResult As BaseInstance
        For Each objInstance In objFather.Children
            objResult = SearchItem(objInstance, strKey)
            If objResult IsNot Nothing Then
                Return objResult
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Ricerca un BaseElement tramite la propria HashCode. Se la collection è un 
    ''' Children allora la ricerca è inizialmente fatta solo sulla collezione 
    ''' dell'istanza corrente, successivamente esegue la ricerca sulle istanze figlio.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal HashCode As N3DElement.HashCodeType) As N3DElement.BaseElement
        Get
            ' Verifica se ricercare la proprietà solo nella collection corrente.
            If m_ChildInstances Or Not TypeOf Me Is Children Then
                ' Se non è un collection di tipo Children allora fa la ricerca in via 
                ' ricorsiva attraverso gli elementi padre.
                Dim objInstance As BaseInstance
                ' Me enumerates recursively (or filtered, for a view), so nested instances are
                ' matched too. Children collections use only the base lookup.
                For Each objInstance In Me
                    If objInstance.GetHashCode.Equals(HashCode.HashCode) Then
                        Return objInstance
                    End If
                Next
            Else
                Return MyBase.Item(HashCode)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Ritorna il BaseElement con posizione iIndex all'interno di Me.Items.  
    ''' Solo per le collezioni non ChildInstances.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal iIndex As Int32) As BaseInstance
        Get
            ' The index is 1-based. For views and non-Children collections it counts positions in
            ' the recursive enumeration order. For example, with A holding child B and a sibling
            ' C, index 2 is B. Index 0 returns Nothing.
            If m_ChildInstances Or Not TypeOf Me Is Children Then
                If iIndex >= 0 Then
                    Dim I As Int32 = 1
                    Dim objInstance As BaseInstance
                    For Each objInstance In Me
                        If I = iIndex Then
                            Return objInstance
                        End If
                        I += 1
                    Next
                End If
            Else
                If iIndex > 0 And iIndex <= m_colElement.Count Then
                    Return CType(m_colElement.Item(iIndex), BaseInstance)
                End If
            End If
            Return Nothing
        End Get
    End Property

#End Region
#Region " Public Function "

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' A view has no count of its own, so each call walks the whole father tree and counts
            ' the matches.
            If m_ChildInstances Then
                Dim vCount As Int32 = 0
                Dim objInstance As BaseInstance
                For Each objInstance In Me
                    vCount += 1
                Next
                Return vCount
            Else
                Return MyBase.Count
            End If
        End Get
    End Property

    Public Shadows Overridable Function Add(ByRef objInstance As BaseInstance, Optional ByRef sKey As String = "") As BaseInstance
        Try
            Dim vInstanceFather As BaseInstance
            If m_ChildInstances Then
                Dim vInstanceChild As BaseInstance
                ' A view adds to the father's collection but raises the event on itself.
                vInstanceChild = m_InstancesFather.Add(objInstance, sKey)
                Rise_onAddNewItem(vInstanceChild)
                Return vInstanceChild
            Else
                If objInstance Is Nothing Then
                    Throw New N3DException.AddingOjectNullException()
                End If
                ' An instance already present is returned unchanged and is not added a second
                ' time.
                If Contains(objInstance) Then
                    Return objInstance
                End If
                If m_RicorsiveEnumerator Then
                    If sKey = "" Then
                        ' An empty key falls back to the class name. For example, an instance of
                        ' class Camera gets the key "Camera".
                        sKey = objInstance.GetType.Name
                    End If
                End If
                Dim vInstance As BaseInstance
                vInstance = CType(MyBase.Add(CType(objInstance, N3DElement.BaseElement), sKey), BaseInstance)
                ' Indica che una nuova Istanza è stata aggiunta
                ' a questa Proprietà.
                If TypeOf Me Is Children Then
                    ' Ricerca l'istanza padre a cui Me appartiene
                    vInstanceFather = CType(Me, Children).InstanceFather
                    ' Instances added under a scene are also registered in its AllInstances list.
                    If TypeOf vInstanceFather Is Scene Then
                        CType(vInstanceFather, Scene).AllInstances.Add(vInstance, vInstance.Key)
                    End If
                    If vInstanceFather IsNot Nothing Then
                        ' Father is assigned only when it actually changes.
                        If Not vInstanceFather.Equals(objInstance.Father) Then
                            objInstance.Father = vInstanceFather
                        End If
                    End If
                Else
                    Dim vParent As Scene
                    vParent = Parent
                    ' Top-level instances are mirrored into the scene's Children. Parent must be
                    ' set, or this throws and the error comes back wrapped.
                    vParent.Children.Add(vInstance, vInstance.Key)
                End If
                ' Rileva quando un'istanza viene aggiunta
                If TypeOf objInstance IsNot N3DEditing.N3DEditor Then
                    Dim vInstances As BaseInstances
                    vInstances = objInstance.Parent
                    If vInstances IsNot Nothing Then
                        Dim vScene As Scene
                        vScene = vInstances.Parent
                        ' Rileva solo le Istanze che appartengono ad
                        ' una Scena.
                        If vScene IsNot Nothing Then vScene.onInstanceAdding(objInstance)
                    End If
                End If
                Return vInstance
            End If
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Function

    Public Overrides Sub Remove(ByRef Key As String)
        If m_ChildInstances Then
            m_InstancesFather.Remove(Key)
        Else
            If TypeOf (Parent) Is Scene Then
                ' The scene-wide list is updated first. The local remove is skipped for a missing
                ' key, so a missing key is not an error here.
                Parent.Children.Remove(Key)
            End If
            If m_colElement.Contains(Key) Then
                MyBase.Remove(Key)
            End If
        End If
    End Sub

    Public Function ToArray(ByVal bOnlyVisible As Boolean) As Array
        ' The array is sized from the flat count, grown when nested entries go past it, and then
        ' trimmed to the number of entries filled.
        ' For example, 3 items with 1 visible gives length 1, and none visible gives ReDim to -1,
        ' which is an empty array.
        Dim ArrResult(m_colElement.Count - 1) As BaseInstance
        Dim I As Int32 = -1
        Dim objInstance As BaseInstance
        For Each objInstance In Me
            If Not bOnlyVisible Or objInstance.Visible Then
                I += 1
                If I > ArrResult.GetUpperBound(0) Then ReDim Preserve ArrResult(I)
                ArrResult(I) = objInstance
            End If
        Next
        ReDim Preserve ArrResult(I)
        Return ArrResult
    End Function

    Public Overrides Sub Remove(ByRef Index As Int32)
        Dim I As Int32
        Dim objInstance As BaseInstance
        If m_ChildInstances Or Not TypeOf Me Is Children Then
            ' The index is 1-based. 0 passes this check but matches nothing.
            If Index >= 0 And Index <= m_colElement.Count Then
                I = 1
                For Each objInstance In Me
                    If I = Index Then
                        Dim sKey As String = objInstance.Key
                        If m_colElement.Contains(sKey) AndAlso m_colElement.Item(sKey) Is objInstance Then
                            ' Verifica se è una proprietà del padre
                            If TypeOf (Parent) Is Scene Then
                                Parent.Children.Remove(CType(objInstance, N3DElement.BaseElement))
                            End If
                            MyBase.Remove(sKey)
                        End If
                        Exit For
                    End If
                    I += 1
                Next
            End If
        Else
            If Index > 0 And Index <= m_colElement.Count Then
                MyBase.Remove(Index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applica la Key di ogni os.BaseElement a N3DElement.Key e aggiorna l'hashTable 
    ''' con Key.Key -> N3DElement Replace.
    ''' Key() -> chiavi attuali di N3DElement in collezione
    ''' keyNew -> indica la proprietà Key da Sostituire 
    ''' </summary>
    Friend Sub UpdateChildrenKeys(ByVal Keys() As UpdateKey)
        ' All old keys are removed before any are added back. That way a swap such as A→B together
        ' with B→A never hits a key that is still in use.
        Dim objCollection As New N3DElement.BaseElements
        Dim objElement As N3DElement.BaseElement
        Dim objKey As UpdateKey
        For Each objKey In Keys
            objElement = CType(m_colElement.Item(objKey.Old), N3DElement.BaseElement)
            m_colElement.Remove(objKey.Old)
            objCollection.Add(CType(objElement, BaseInstance), objKey.[New])
        Next
        ' Aggiunge nuovamente i valori con la nuova chiave.
        For Each objElement In objCollection
            m_colElement.Add(CType(objElement, BaseInstance), objElement.Key)
        Next
        objCollection.Clear()
        objCollection.Dispose()
        ' Rebuilds the derived arrays so that they follow the new keys.
        RefreshArrays()
    End Sub

#End Region
#Region " Enumerator "

    ''' <summary>
    ''' Ritorna il valore determinato dell'enumerator
    ''' </summary>
    Public Overrides Function GetEnumerator() As System.Collections.IEnumerator
        ' Indica che l'Aggiunta di nuove istanze
        ' Figlie è abilitata, infatti gli elementi
        ' figli sono anche elementi fratelli. 
        If m_RicorsiveEnumerator Then
            If m_ChildType IsNot Nothing Then
                ' A view enumerates the father's tree, filtered by its type.
                Return New N3DInstancesEnumerator(m_InstancesFather, m_ChildType)
            Else
                Return New N3DInstancesEnumerator(Me)
            End If
        Else
            ' BaseElements (Sub & Father)
            Return m_colElement.GetEnumerator
        End If
    End Function

    Public Function GetCollectionByType(ByVal v_Type As Type) As BaseInstances
        Return New BaseInstances(v_Type, Me)
    End Function

    ''' <summary>
    ''' Unlike the enumerator's version, the type itself is never compared, so only strict
    ''' subclasses of Search pass. Passing BaseElement itself to the view constructor is rejected.
    ''' </summary>
    Private Function SearchBaseType(ByRef myType As Type, ByVal Search As Type) As Boolean
        If Search Is Nothing Then Return True
        If myType Is Nothing Then Return False
        If myType.BaseType Is Nothing Then Return False
        If myType.BaseType.FullName.StartsWith("System.") Then Return False
        If myType.BaseType.FullName.StartsWith("Microsoft.") Then Return False
        If myType.BaseType.Equals(Search) Then Return True
        Return SearchBaseType(myType.BaseType, Search)
    End Function

#End Region

End Class


Class BaseInstancesConverter
    Inherits TypeConverter

    ' Overrides the ConvertTo method of TypeConverter.
    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        If destinationType Is GetType(System.String) Then
            If TypeOf (value) Is BaseInstances Then
                With CType(value, BaseInstances)
                    ' For a view, Count walks the whole tree, so this text costs a full
                    ' enumeration.
                    Return "(" & .Count & ")"
                End With
            Else
                Return "(none)"
            End If
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    ' Overrides the CanConvertTo method of TypeConverter.
    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        ' Accepts the target types of the base conversion, to which anything other than String
        ' falls through.
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class


Public Class BaseInstancesEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    ' Displays the UI for value selection.
    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

        ' Retrieves the IWindowsFormsEditorService of the Properties window.
        Dim editorService As IWindowsFormsEditorService = CType(provider.GetService( _
            GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

        ' Displays the UI.
        If editorService IsNot Nothing Then
            ' Display the Dialog.
            Dim objInstance As BaseInstance
            Dim objFather As BaseInstance = CType(context.Instance, BaseInstance)
            With objFather
                Dim vTmpScene As Scene
                vTmpScene = Nothing
                ' The scene is either the edited object itself or the scene that owns that
                ' object's collection. Without a scene, no dialog is shown.
                If TypeOf objFather Is Scene Then
                    vTmpScene = CType(objFather, Scene)
                Else
                    Dim vTmp As N3DElement.BaseElements = objFather.Parent
                    If vTmp IsNot Nothing Then
                        If vTmp.Parent IsNot Nothing Then
                            vTmpScene = vTmp.Parent
                        End If
                    End If
                End If
                If vTmpScene IsNot Nothing Then
                    With New N3DElementDialog("Instance", GetType(BaseInstance), GetType(BaseInstance), vTmpScene.AllInstances, False)
                        .ShowDialog()
                        objInstance = CType(.ReturnElement, BaseInstance)
                        .Dispose()
                    End With
                    ' Add se ha un valore diverso da Nothing.
                    If objInstance IsNot Nothing Then
                        .Children.Add(objInstance)
                    End If
                End If
            End With
            ' The collection was changed in place, so the grid receives the same reference back.
            Return value
        End If
        Return value
    End Function

End Class

End Namespace
