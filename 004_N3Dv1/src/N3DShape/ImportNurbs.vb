' Builds a surface from a text file of space-separated X Y Z triples: every 16 points read become
' one 4x4 patch added through the Nurbs base, and the whole shape is then centered. Assigning
' FileName reloads the file only when the path differs from the last one loaded successfully. XML
' persistence stores the detail level and a file path relative to the document's folder, and
' restores them before the base attributes are read.
Imports System.IO
Imports System.ComponentModel

Imports N3DXML.N3DXML
Imports N3DXML

Namespace N3DShape
Public Class ImportNurbs
    Inherits Nurbs

    'modifica rispetto al file vb6
    Sub New()
        ' The parameterless form uses a detail level of 16.
        MyBase.New(16)
    End Sub
    Sub New(ByVal iDettaglio As Integer)
        MyBase.New(iDettaglio)
    End Sub
    Sub New(ByVal iDettaglio As Integer, ByVal sFileName As String)
        MyBase.New(iDettaglio)
        ' Going through the property, not the field, loads the file during construction.
        Me.FileName = sFileName
    End Sub

    ''' <summary>
    ''' Path currently shown; it can differ from m_strFileLoaded after a failed load.
    ''' </summary>
    Private m_strFileName As String
    <Editor(GetType(N3Dv1.AttributeEditors.FileNameEditorPTS), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property FileName() As String
        Get
            FileName = m_strFileName
        End Get
        Set(ByVal src As String)
            ' The load runs first, so if it throws, m_strFileName keeps its old value.
            If src <> m_strFileLoaded Then LoadNurbs(src)
            m_strFileName = src
        End Set
    End Property
    ''' <summary>
    ''' Path of the last file fully parsed; an empty path also resets it to "".
    ''' </summary>
    Private m_strFileLoaded As String

    Private Sub LoadNurbs(ByVal strFileName As String)
        Dim Reader As StreamReader = Nothing

        Try
            ' The shape is cleared before the file is opened, so a missing or bad file leaves it
            ' empty.
            Clear()
            GC.Collect()

            If strFileName = "" Then
                m_strFileLoaded = ""
                Exit Sub
            End If

            Reader = New StreamReader(strFileName)

            Dim Content As String = Reader.ReadToEnd()

            ' Line feeds become tabs and carriage returns are dropped, so each token is either a
            ' line or a tab-separated field.
            Content = Replace(Content, vbLf, vbTab)
            Content = Replace(Content, vbCr, "")

            Dim ListaTokens() As String = Split(Content, vbTab)

            'crea 16 punti con indici 1..16
            Dim p(16) As Point3D
            Dim i, j As Integer
            i = 0
            j = -1
            Dim arrXYZ() As String
            Dim StrAct As String
            'legge i punti dal campo data
            For Each strData As String In ListaTokens
                StrAct = strData
                j = j + 1 'solo per il debug
                StrAct = LTrim(RTrim(StrAct))
                If StrAct <> "" Then
                    ' Only tokens with exactly three parts count; two spaces between numbers give
                    ' more than three parts, and the token is skipped.
                    arrXYZ = Split(StrAct, " ")
                    If arrXYZ.Length = 3 Then
                        i = i + 1
                        ' Val reads the leading number and scales it by 500, so "0.1 0.2 0.3"
                        ' gives (50, 100, 150).
                        p(i).X = Val(arrXYZ(0)) * 500
                        p(i).Y = Val(arrXYZ(1)) * 500
                        p(i).Z = Val(arrXYZ(2)) * 500

                        If i = 16 Then
                            ' The argument order transposes the grid: points 1 to 4 from the file
                            ' become the first entry of each group of four.
                            Me.AddShape( _
                                p(1), p(5), p(9), p(13), _
                                p(2), p(6), p(10), p(14), _
                                p(3), p(7), p(11), p(15), _
                                p(4), p(8), p(12), p(16) _
                            )
                            ' The counter restarts for the next patch, so a final group of fewer
                            ' than 16 points is never added.
                            i = 0
                        End If
                    Else
                        If Debugger.IsAttached Then Debugger.Break()
                    End If
                End If
            Next

            Me.Center()

            m_strFileName = strFileName
            m_strFileLoaded = strFileName

        Catch exFNF As FileNotFoundException
            ' A missing file is rethrown as a general Exception that keeps the original as its
            ' inner exception.
            Throw New Exception("File not Found Exception! (" & exFNF.Message & ")", exFNF)
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is closed on success, on an early exit and on failure.
            If Not (Reader Is Nothing) Then
                Reader.Close()
                Reader.Dispose()
            End If
        End Try

    End Sub

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        ' The inner schemas list this type's base chain, down to N3DElement.
        Dim s As New N3DSchemaType("N3Dv1.N3DShape.ImportNurbs", "Schemas/N3Dv1.N3DShape.ImportNurbs.v1.0.xsd", Nothing, 1.0F, "")
        s.InnerSchemas = New List(Of N3DSchemaType)
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connection.Shape", "Schemas/N3Dv1.N3DNode.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.BaseShape", "Schemas/N3Dv1.N3DShape.BaseShape.v1.0.xsd", Nothing, 1.0F, ""))
        s.InnerSchemas.Add(New N3DSchemaType("N3Dv1.N3DShape.Nurbs", "Schemas/N3Dv1.N3DShape.Nurbs.v1.0.xsd", Nothing, 1.0F, ""))
        Schemas.Add(s)
    End Sub

    Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        MyBase.WriteAttributes(Attributes)

        Attributes.Add(New N3DXMLAttribute("details", m_sDetail.ToString(g_EngCultureInfo)))
        ' The path is stored relative to the folder of FilePath.
        Attributes.Add(New N3DXMLAttribute("filename", (Get_RelativePath(m_strFileName, IO.Path.GetDirectoryName(FilePath)))))
    End Sub

    Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
        ' Integer.Parse throws if "details" is not an integer, and then no file is loaded.
        Me.Detail = Integer.Parse(Attributes.Read("details", True))
        ' The stored relative path is resolved against the document's folder, which triggers a
        ' load.
        Me.FileName = (Get_AbsolutePath(Attributes.Read("filename", True), IO.Path.GetDirectoryName(FilePath)))
        MyBase.ReadAttributes(Attributes)
    End Sub

End Class
End Namespace
