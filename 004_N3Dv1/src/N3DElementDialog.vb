' Lets the user pick a scene element in one of three ways: load it from an XML file in a chosen
' folder, create a new instance of a concrete class derived from the base type, or reuse an
' element already in the scene. Loading the form only starts a timer, and its tick fills the class
' list first and then the file list. The shared m_Exit flag stops those loops, because their
' Application.DoEvents calls let button handlers run in the middle of a scan. OK builds
' ReturnElement through the overridable GetReturnElement and closes the form, while CheckType lets
' a subclass filter both lists.
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Partial Public Class N3DElementDialog

    ''' <summary>
    ''' v_BaseType sets which classes are listed and names the registry value that remembers the
    ''' folder, v_Type is the class whose schema validates files and which is instantiated to load
    ''' them, and the captions are set after InitializeComponent because the controls exist only
    ''' from then on.
    ''' </summary>
    Public Sub New(ByVal v_LabelDialog As String, _
                   ByVal v_BaseType As Type, _
                   ByVal v_Type As Type, _
                   ByVal v_SceneElements As N3DElement.BaseElements, _
                    ByVal v_AddItSelf As Boolean)
        MyBase.New()

        m_LabelDialog = v_LabelDialog
        m_BaseType = v_BaseType
        m_Type = v_Type
        m_SceneElements = v_SceneElements
        m_Exit = False
        m_AddItSelf = v_AddItSelf
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        GroupBox1.Text = "Load a " & m_LabelDialog
        GroupBox2.Text = m_LabelDialog & " Libraries"
        Me.Text = m_LabelDialog & " Browser"

    End Sub

    ''' <summary>
    ''' Stays Nothing until OK produces an element, and is reset on every timer tick.
    ''' </summary>
    Public ReturnElement As N3DElement.BaseElement

    Private m_LabelDialog As String = ""
    Private m_BaseType As Type
    Private m_Type As Type
    Private m_SceneElements As N3DElement.BaseElements
    ''' <summary>
    ''' Cancellation flag shared by the scan loops and the button handlers, which run inside the
    ''' loops' DoEvents calls.
    ''' </summary>
    Private m_Exit As Boolean
    Private m_AddItSelf As Boolean

    ''' <summary>
    ''' Deferring the scan to the timer lets the form appear before the possibly slow list building
    ''' starts.
    ''' </summary>
    Private Sub Form2_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TimerLoad.Enabled = True
    End Sub
    ''' <summary>
    ''' Lists the *.xml files in txtDir that validate against m_Type's schema and pass CheckType,
    ''' showing each file name and storing the full path in Tag; errors such as a missing folder are
    ''' swallowed and leave the list empty.
    ''' </summary>
    Private Sub BuildFileList()
        lvwFiles.Items.Clear()

        Dim ValidTest As ElementValidator = Nothing
        Try
            Dim CountFile As Integer
            Dim FileNames() As String
            Dim RootType As System.Type
            Dim myItem As ListViewItem

            Try
                FileNames = Directory.GetFiles(txtDir.Text, "*.xml")
                ProgressBar1.Maximum = FileNames.Length
                ' For example, 3 files give Maximum 3 and Value steps 1, 2, 3; an empty folder
                ' leaves at once, and the Finally block still resets the bar.
                If ProgressBar1.Maximum <= 0 Then Exit Sub
                CountFile = 0
                ' One validator serves the whole scan and is disposed in Finally, also when the
                ' scan is cancelled.
                ValidTest = New ElementValidator(m_Type)
                Dim FileName As String
                For Each FileName In FileNames
                    If m_Exit Then Exit Sub
                    CountFile += 1
                    ProgressBar1.Value = CountFile
                    ' Reset so that a file that fails validation cannot hand the previous file's
                    ' root type to CheckType.
                    RootType = Nothing
                    If CheckFile(ValidTest, FileName, RootType) Then
                        If CheckType(RootType) Then
                            myItem = lvwFiles.Items.Add(System.IO.Path.GetFileName(FileName))
                            myItem.Tag = FileName
                        End If
                    End If
                    If m_Exit Then Exit Sub
                    Application.DoEvents()
                Next FileName
            Catch ex As Exception

            End Try
        Finally
            ProgressBar1.Value = 0
            If IsNothing(ValidTest) = False Then
                ValidTest.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stops any running scan first; a new non-empty folder is stored per base type and rescanned
    ''' through the timer, otherwise clearing the flag lets a scan paused in DoEvents carry on.
    ''' </summary>
    Private Sub cmdDir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDir.Click
        m_Exit = True

        FolderBrowserDialog1.SelectedPath = txtDir.Text
        FolderBrowserDialog1.ShowDialog()
        If FolderBrowserDialog1.SelectedPath <> "" And FolderBrowserDialog1.SelectedPath <> txtDir.Text Then
            txtDir.Text = FolderBrowserDialog1.SelectedPath
            Using TmpKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ObneVio\N3DNET\N3DElementDialog")
                TmpKey.SetValue(m_BaseType.Name & "_Path", txtDir.Text)
            End Using
            TimerLoad.Enabled = True
        Else
            m_Exit = False
        End If
    End Sub

    ''' <summary>
    ''' Walks the base-class chain recursively and is true only when Search is a proper ancestor
    ''' reached before a System., Microsoft. or BaseElement type; e.g. C→B→A with Search A checks B,
    ''' then A, giving True, and the type itself is never compared.
    ''' </summary>
    Private Function SearchBaseType(ByRef myType As Type, ByVal Search As Type) As Boolean
        If IsNothing(myType) Then Return False
        If IsNothing(myType.BaseType) Then Return False
        If myType.BaseType.FullName.StartsWith("System.") Then Return False
        If myType.BaseType.FullName.StartsWith("Microsoft.") Then Return False
        If myType.BaseType.Equals(GetType(N3DElement.BaseElement)) Then Return False
        If myType.BaseType.Equals(Search) Then Return True
        Return SearchBaseType(myType.BaseType, Search)
    End Function
    ''' <summary>
    ''' Any exception during validation counts as an invalid file, so one bad file does not end the
    ''' scan.
    ''' </summary>
    Private Function CheckFile(ByVal ValidTest As ElementValidator, ByVal sFileName As String, ByRef RootType As System.Type) As Boolean
        Try
            Return ValidTest.ValidateXml(sFileName, RootType)
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Hook for subclasses; the base version accepts every type.
    ''' </summary>
    Protected Overridable Function CheckType(ByVal RootType As System.Type) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Tag holds the full type name for classes and "Elements:" plus the hash code for scene
    ''' elements, and cmdOk_Click tells the two apart by that prefix.
    ''' </summary>
    Private Sub BuildLibraries()
        lvwLibraries.Items.Clear()

        Dim myItem As ListViewItem

        ' SearchBaseType never matches the base type itself, so it is listed only through this
        ' flag.
        If m_AddItSelf Then
            myItem = lvwLibraries.Items.Add(m_BaseType.FullName)
            myItem.Tag = m_BaseType.FullName
        End If

        Dim Asbl As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(m_BaseType)

        For Each mytype As Type In Asbl.GetTypes

            Dim tmpType As System.Type = mytype

            If SearchBaseType(tmpType, m_BaseType) Then
                If tmpType.IsAbstract = False Then
                    If CheckType(tmpType) Then
                        If tmpType.IsNestedPrivate = False Then
                            myItem = lvwLibraries.Items.Add(tmpType.FullName)
                            myItem.Tag = tmpType.FullName
                        End If
                    End If
                End If
            End If

            ' Cancelling ends only the class loop; the scene elements below are still added.
            If m_Exit Then Exit For

            Application.DoEvents()
        Next mytype

        If IsNothing(m_SceneElements) = False Then
            Dim OneItem As N3DElement.BaseElement
            For Each OneItem In m_SceneElements
                myItem = lvwLibraries.Items.Add(OneItem.Name)
                myItem.Tag = "Elements:" & OneItem.GetHashCode
            Next OneItem
        End If
    End Sub

    ''' <summary>
    ''' Stops any scan, demands a selection and disables the form while the element is created; the
    ''' selection handlers clear the other list, so normally only one branch below runs.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        m_Exit = True
        Application.DoEvents()

        If lvwFiles.SelectedItems.Count = 0 And lvwLibraries.SelectedItems.Count = 0 Then
            MsgBox("Select a " & m_LabelDialog)
            ' Clearing the flag lets an interrupted scan resume after the message.
            m_Exit = False
            Exit Sub
        End If
        Cursor = Cursors.WaitCursor
        Application.DoEvents()
        Enabled = False

        ' A nonzero count converts to True; only the first selected item is used.
        If lvwFiles.SelectedItems.Count Then
            Dim SelectedIndex As Integer = 0
            Dim XmlFile As String = lvwFiles.SelectedItems.Item(SelectedIndex).Tag

            If XmlFile <> "" Then
                Try
                    Dim Asbl As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(N3DElement.BaseElement))

                    ' The instance is created from BaseElement's assembly, so m_Type must be
                    ' defined there; a failure ends in the message box below.
                    Dim ret As N3DElement.BaseElement = Asbl.CreateInstance(m_Type.FullName)
                    ' ret serves only as a loader: the element returned by Load is kept and ret is
                    ' disposed.
                    ReturnElement = GetReturnElement(ret.Load(XmlFile, True))
                    ret.Dispose()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            End If

        End If

        If lvwLibraries.SelectedItems.Count Then
            Dim SelectedIndex As Integer = 0
            Dim LibName As String = lvwLibraries.SelectedItems.Item(SelectedIndex).Tag

            If LibName <> "" Then
                Try
                    If LibName.StartsWith("Elements:") Then
                        ' Substring(9) drops the 9-character "Elements:" prefix, e.g.
                        ' "Elements:4711" gives 4711; Exit Try skips instantiation, so scene
                        ' elements bypass GetReturnElement.
                        ReturnElement = m_SceneElements.Item(New N3DElement.HashCodeType(CInt(LibName.Substring(9))))
                        Exit Try
                    End If

                    Dim Asbl As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(N3DElement.BaseElement))

                    Dim ret As N3DElement.BaseElement = Asbl.CreateInstance(LibName)
                    ReturnElement = GetReturnElement(ret)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

            End If

        End If

        Cursor = Cursors.Default
        Application.DoEvents()
        Enabled = True
        ' Closing ends ShowDialog without disposing the dialog, so the caller can still read
        ' ReturnElement; under Mono a modal dialog that is only hidden leaves its owner disabled.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Leaves ReturnElement as the timer reset it, Nothing, and stops any scan.
    ''' </summary>
    Private Sub cmdKO_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdKO.Click
        m_Exit = True
        Application.DoEvents()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Hook for subclasses to wrap or replace the loaded or created element.
    ''' </summary>
    Protected Overridable Function GetReturnElement(ByVal LoadedElement As N3DElement.BaseElement) As N3DElement.BaseElement
        Return LoadedElement
    End Function

    ''' <summary>
    ''' The two handlers keep a selection in only one list at a time.
    ''' </summary>
    Private Sub lvwLibraries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwLibraries.SelectedIndexChanged
        If lvwLibraries.SelectedItems.Count > 0 Then
            lvwFiles.SelectedItems.Clear()
        End If
    End Sub

    Private Sub lvwFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwFiles.SelectedIndexChanged
        If lvwFiles.SelectedItems.Count > 0 Then
            lvwLibraries.SelectedItems.Clear()
        End If
    End Sub

#Region "N3DInstanceDialog"

    Partial Private Class ElementValidator
        Inherits N3DXML
        ''' <summary>
        ''' The file type is the one named by the FileSchema attribute of v_Type or of its nearest
        ''' base class, so ValidateXml accepts the files saved from that family of classes.
        ''' </summary>
        Public Sub New(ByVal v_Type As Type)
            ' With inherit True the attribute may come from the nearest base class; e.g.
            ' TypeFullName "A.B" gives the schema path "Schemas/A.B.xsd".
            Dim v_FileSchema As FileSchema = CType(Attribute.GetCustomAttribute(v_Type, GetType(FileSchema), True), FileSchema)
            m_FileTypeSchema = New N3DFileType(New N3DSchemaType(v_FileSchema.TypeFullName, "Schemas/" & v_FileSchema.TypeFullName & ".xsd"), v_Type.FullName)
        End Sub
        ''' <summary>
        ''' Supplies the file type built in the constructor.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As N3DXML.N3DFileType
            Return m_FileTypeSchema
        End Function
    End Class

#End Region

    ''' <summary>
    ''' Disabling the timer makes each enable run one scan; CreateSubKey opens or creates the key,
    ''' and the remembered path defaults to the startup folder.
    ''' </summary>
    Private Sub TimerLoad_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerLoad.Tick
        TimerLoad.Enabled = False
        m_Exit = False
        ReturnElement = Nothing

        Using TmpKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ObneVio\N3DNET\N3DElementDialog")
            txtDir.Text = CStr(TmpKey.GetValue(m_BaseType.Name & "_Path", Application.StartupPath))
        End Using
        BuildLibraries()
        Application.DoEvents()
        ' A cancel during the class scan also skips the file scan.
        If m_Exit Then Exit Sub
        BuildFileList()
    End Sub
End Class
