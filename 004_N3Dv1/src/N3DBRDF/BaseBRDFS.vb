' Adds the layer for BRDFs with a glossy map. The generic BRDF and BRDFSample calls are forwarded
' to the abstract BRDFS and BRDFSSample, and an extra "BRDFS" outgoing connection is registered
' next to "BRDF". Initialize also creates a glossy map with intensity 1 and stores it in the
' shared map collection under the key "Glossy", so the BaseBRDF code writes, reads and visits it
' along with every other map. At construction and in Clear, the base Initialize runs first and
' this one second, and Clear puts in a fresh glossy map each time. Schemas and main tags follow
' the same pattern as BaseBRDFD, with prefix "bbs".
Namespace N3DBRDF
Public MustInherit Class BaseBRDFS
    Inherits BaseBRDF

    ''' <summary>
    ''' Also held inside m_colMap under the key "Glossy"; this field is a shortcut to that entry and
    ''' is replaced whenever Initialize runs.
    ''' </summary>
    Protected WithEvents m_GlossyMap As N3DMap.Single
    Public MustOverride Function BRDFS(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
    Public MustOverride Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

    Public Sub New()
        ' The implicit base constructor has already created m_colMap, which Initialize below needs
        ' when it adds the glossy map.
        modNow3D.Initialize()
        Initialize()
    End Sub

    Public Sub New(ByVal v_ParentNameSpace As N3DXML.N3DNameSpace)
        MyBase.New(v_ParentNameSpace)
        modNow3D.Initialize()
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_colOutConnection.Remove("BRDFS")
            Dim conParentBrdfS As New N3DNode.N3DConnection.BaseBRDFS(Me)
            conParentBrdfS.SetValue(Me)
            m_colOutConnection.Add(conParentBrdfS, "BRDFS")

            ' Any earlier glossy map is removed from the collection and disposed before a new one
            ' is made. A caller still holding the old GlossyMap reference after Clear therefore
            ' holds a disposed map.
            If m_GlossyMap IsNot Nothing Then
                m_colMap.Remove("Glossy")
                m_GlossyMap.Dispose()
                m_GlossyMap = Nothing
            End If
            ' The map returned by Add is kept in the field and starts with the name "Glossy" and
            ' intensity 1.0.
            m_GlossyMap = m_colMap.Add(New N3DMap.Single, New N3DXML.N3DNameSpace("bbs", "N3Dv1.N3DBRDF.BaseBRDFS"), "Glossy")
            m_GlossyMap.Name = "Glossy"
            m_GlossyMap.Intensity = 1.0F
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            ' The base Clear runs first, emptying the map collection and rebuilding "BRDF";
            ' Initialize then re-adds "BRDFS" and a new glossy map.
            MyBase.Clear()
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_Disposed = False Then
            If disposing Then
                ' The glossy map is disposed here only on an explicit dispose, but the field is
                ' cleared on either path; BaseBRDF.Dispose then releases the map collection.
                If m_GlossyMap IsNot Nothing Then
                    m_GlossyMap.Dispose()
                End If
            End If
            m_GlossyMap = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Public ReadOnly Property GlossyMap() As N3DMap.Single
        Get
            Return m_GlossyMap
        End Get
    End Property

    Public Overloads Overrides Function BRDF(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
        ' Generic callers that only know BaseBRDF reach the subclass's BRDFS through this
        ' override.
        Return BRDFS(r_RenderSession)
    End Function

    Public Overloads Overrides Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
        Return BRDFSSample(r_RenderSession, UV)
    End Function

    ''' <summary>
    ''' Same three-version layout as BaseBRDF, under prefix "bbs", with each version nesting the
    ''' BaseBRDF schema of the same number.
    ''' </summary>
    Public Overloads Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim InputINode As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v2.0.xsd", Nothing, 2, "bbs")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2, "bb"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, "bbs")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "bb"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1, "bbs")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1, "bb"))
        Schemas.Add(InputINode)
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' Arguments are ignored: every save writes element "n3dnode" in the base-node namespace,
        ' with xsi type "nt:n3dbrdfs".
        MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dbrdfs", "nt", True)
    End Sub

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        ' Version 1.0 and 1.1 files are read with main element "n3dbrdfs"; version 2 files use the
        ' tag the caller passes.
        If Me.m_FileVersion <= 1.1F Then
            MyBase.SetReaderMainTag("n3dbrdfs")
        Else
            MyBase.SetReaderMainTag(v_MainElementTag)
        End If
    End Sub
End Class
End Namespace
