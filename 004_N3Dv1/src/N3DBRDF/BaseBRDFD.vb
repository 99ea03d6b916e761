' Adds a layer between BaseBRDF and concrete BRDFs in which the generic BRDF and BRDFSample calls
' are forwarded to the abstract BRDFD and BRDFDSample. Its private Initialize registers a second
' outgoing connection, "BRDFD", next to the "BRDF" connection that the base sets up. It runs after
' the base's own Initialize, both at construction and in Clear. Serialization is adjusted in three
' ways: "bbd" schemas nest the matching BaseBRDF version, the main tag on write is fixed, and the
' reader tag is chosen by file version.
Namespace N3DBRDF
Public MustInherit Class BaseBRDFD
    Inherits BaseBRDF

    Public MustOverride Function BRDFD(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
    Public MustOverride Function BRDFDSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

    ''' <summary>
    ''' BaseBRDF's parameterless constructor runs implicitly first, so modNow3D.Initialize is called
    ''' once there and again here, before this class's Initialize.
    ''' </summary>
    Public Sub New()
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
            ' Removed first so that a rerun from Clear replaces the "BRDFD" entry rather than
            ' adding it again; the base "BRDF" entry is left in place.
            m_colOutConnection.Remove("BRDFD")
            Dim conParentBrdfD As New N3DNode.N3DConnection.BaseBRDFD(Me)
            conParentBrdfD.SetValue(Me)
            m_colOutConnection.Add(conParentBrdfD, "BRDFD")
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overrides Sub Clear()
        Try
            ' Order matters: the base Clear rebuilds "BRDF" and empties the maps before this class
            ' re-adds "BRDFD", so both connections are present afterwards.
            MyBase.Clear()
            Initialize()
        Catch ex As Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    Public Overloads Overrides Function BRDF(ByRef r_RenderSession As RenderSession) As N3DColor.ColorF
        ' Generic callers that only know BaseBRDF reach the subclass's BRDFD through this
        ' override.
        Return BRDFD(r_RenderSession)
    End Function

    Public Overloads Overrides Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
        Return BRDFDSample(r_RenderSession, UV)
    End Function

    ''' <summary>
    ''' Each version nests the BaseBRDF schema of the same number (2.0, 1.1, 1.0) under prefix "bb".
    ''' As in the base, only 2.0 includes the connection schema, and 1.0 omits the maps schema.
    ''' </summary>
    Public Overloads Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim InputINode As New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v2.0.xsd", Nothing, 2, "bbd")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v2.0.xsd", Nothing, 2, "bb"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, "bbd")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "bb"))
        Schemas.Add(InputINode)
        InputINode = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1, "bbd")
        InputINode.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
        InputINode.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1, "bb"))
        Schemas.Add(InputINode)
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' All arguments are ignored: every save uses element "n3dnode" in the base-node namespace,
        ' with xsi type "nt:n3dbrdfd".
        MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dbrdfd", "nt", True)
    End Sub

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        ' Files at version 1.1 or below are read with main element "n3dbrdfd". For example, a
        ' version 1.0 file reads "n3dbrdfd", while a version 2 file keeps the tag passed in.
        If Me.m_FileVersion <= 1.1F Then
            MyBase.SetReaderMainTag("n3dbrdfd")
        Else
            MyBase.SetReaderMainTag(v_MainElementTag)
        End If
    End Sub

End Class
End Namespace
