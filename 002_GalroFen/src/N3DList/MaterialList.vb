' Shows one list item per material in a Materials collection, storing each material's key in the
' item's Tag. On mouse-up, or key-up while an item is selected, the key of the first selected item
' is used to look the material up again in the stored collection, and SelectChanged is raised. The
' collection must be set through the property or BuildByMaterials before the user selects
' anything, because that lookup reads it.
Imports N3Dv1.N3DNode
Imports N3Dv1.N3DElement
Imports N3Dv1.N3DMaterial

Namespace N3DList
Public Class MaterialList

    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region "New Event"
    Public Event SelectChanged(ByVal sender As Object, ByVal e As MaterialListMouseClickEventArgs)
#End Region

    Private m_Materials As Materials
    Public Property Materials() As Materials
        Get
            Materials = m_Materials
        End Get
        Set(ByVal Value As Materials)
            m_Materials = Value
        End Set
    End Property

    ''' <summary>
    ''' Repopulates the list from the stored collection, and throws when none has been assigned yet.
    ''' </summary>
    Public Sub ReBuild()
        If m_Materials Is Nothing Then
            Throw New Exception("The Materials is null!")
        Else
            BuildByMaterials(m_Materials)
        End If
    End Sub

    ''' <summary>
    ''' Stores the new collection and clears the items first, so repeated calls don't duplicate
    ''' entries. Item order follows the collection's enumeration order.
    ''' </summary>
    Public Sub BuildByMaterials(ByVal v_Materials As Materials)
        m_Materials = v_Materials
        Me.Items.Clear()
        Dim l As ListViewItem
        Dim refMaterial As BaseMaterial

        For Each refMaterial In m_Materials
            l = Me.Items.Add(refMaterial.Name)
            l.ToolTipText = refMaterial.Name
            ' The Tag holds the key rather than the material, and MouseUp turns it back into the
            ' material.
            l.Tag = refMaterial.Key
        Next
    End Sub

    ''' <summary>
    ''' The selection starts as "none" with empty mouse data until the first mouse-up or key-up.
    ''' </summary>
    Private m_Selection As New MaterialListMouseClickEventArgs(Nothing, MaterialListMouseClickEventArgs.SelectionEnum.none, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))

    ''' <summary>
    ''' Any key release runs the mouse-up path with empty mouse data if some item is selected, so
    ''' keyboard navigation raises SelectChanged too.
    ''' </summary>
    Private Sub MaterialList_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim objListItem As ListViewItem
        For Each objListItem In Me.Items
            If objListItem.Selected Then
                MaterialList_MouseUp(Me, New MouseEventArgs(MouseButtons.None, 0, 0, 0, 0))
                Exit Sub
            End If
        Next
    End Sub

    Private Sub MaterialList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If SelectedItems.Count > 0 Then
            ' Only the first selected item is reported.
            m_Selection = New MaterialListMouseClickEventArgs(m_Materials.Item(CStr(SelectedItems.Item(0).Tag)), MaterialListMouseClickEventArgs.SelectionEnum.Material, e)
        Else
            ' A release with no selection still raises the event, typed as none.
            m_Selection = New MaterialListMouseClickEventArgs(Nothing, MaterialListMouseClickEventArgs.SelectionEnum.none, e)
        End If
        RaiseEvent SelectChanged(Me, m_Selection)
    End Sub

    ''' <summary>
    ''' Raises no SelectChanged, since only MouseUp raises it.
    ''' </summary>
    Public Sub DeselectMaterial()
        SelectedItems.Clear()
    End Sub

    ''' <summary>
    ''' Selects the first item whose tag matches, without clearing other selections or raising
    ''' SelectChanged.
    ''' </summary>
    Public Function SelectMaterialByTag(ByVal sTag As String) As Boolean
        Dim objLisetItem As ListViewItem
        For Each objLisetItem In Me.Items
            If sTag = CStr(objLisetItem.Tag) Then
                objLisetItem.Selected = True
                Return True
            End If
        Next
        Return False
    End Function

    Public Class MaterialListMouseClickEventArgs
        Inherits N3DElementClickEventArgs(Of MaterialListMouseClickEventArgs.SelectionEnum)

        Public Enum SelectionEnum
            none = 0
            Material = 1
        End Enum

        Public Sub New(ByVal SelectionObject As Object, ByVal SelectionType As SelectionEnum, ByVal e As MouseEventArgs)
            MyBase.New(SelectionObject, SelectionType, e)
        End Sub

        ''' <summary>
        ''' Returns the stored base event data cast to MouseEventArgs.
        ''' </summary>
        Public Shadows ReadOnly Property EventArgs() As MouseEventArgs
            Get
                Return CType(MyBase.EventArgs, MouseEventArgs)
            End Get
        End Property
    End Class
End Class
End Namespace
