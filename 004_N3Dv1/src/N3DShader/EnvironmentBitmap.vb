' Maps a bitmap as an environment. Instead of the shaded point, the inherited XYZ2UV node receives
' the ray direction after it is converted to world space, so the colour depends on where the ray
' points. The constructor builds the chain RayDirection → P3DToWorldSpace → XYZ2UV, and both new
' nodes take the render session through inputs registered under the same name. The mapping
' properties are narrowed: MappingVector is hidden and cannot be read, and MappingType ignores
' cylindrical and planar values. SetSchemas describes three stored versions of the format.
Namespace N3DShader
Public Class EnvironmentBitmap
    Inherits SurfaceBitmap

    ''' <summary>
    ''' Public and read-only so callers can reach the internal conversion nodes; both are disposed
    ''' together with this node.
    ''' </summary>
    Public ReadOnly NodeP3DToWorldSpace As N3DNode.P3DToWorldSpace
    Public ReadOnly NodeRayDirection As N3DNode.RayDirection
    Public Sub New()

        'preparo il nodo per la conversione nello spazio mondiale
        Me.NodeP3DToWorldSpace = New N3DNode.P3DToWorldSpace
        Me.NodeP3DToWorldSpace.CanSave = False
        ' The RayDirection node below registers a second input under this same "RenderSession"
        ' name.
        Me.m_colInConnection.Add(Me.NodeP3DToWorldSpace.In_RenderSession, "RenderSession", True)

        Me.NodeRayDirection = New N3DNode.RayDirection
        Me.NodeRayDirection.CanSave = False
        Me.m_colInConnection.Add(Me.NodeRayDirection.In_RenderSession, "RenderSession", True)

        'collego i nodi
        Me.NodeP3DToWorldSpace.In_P.LinkedConnection = Me.NodeRayDirection.Out_P
        ' This replaces any earlier link on In_Point3D, so the mapped UV comes from the converted
        ' ray direction rather than from the shaded point.
        Me.NodeXYZ2UV.In_Point3D.LinkedConnection = Me.NodeP3DToWorldSpace.Out_P

        Call modNow3D.Initialize()
        Call Initialize()
    End Sub
    ''' <summary>
    ''' Called from the constructor and from Clear, so the name is restored after every reset.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "EnvironmentBitmap"
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The base reset runs first; Initialize then restores the name.
    ''' </summary>
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            Call Initialize()
        Catch ex As System.Exception
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The two internal nodes are released only on the first explicit dispose. The base Dispose is
    ''' called every time.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me.NodeP3DToWorldSpace.Dispose()
                Me.NodeRayDirection.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Hidden from editors and property grids. Reading the property throws NotSupportedException
    ''' and writing to it does nothing, so code that copies this property between SurfaceBitmap
    ''' nodes fails on the read.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property MappingVector() As SurfaceBitmap.MappingVectorEnum
        Get
            Throw New System.NotSupportedException
        End Get
        Set(ByVal value As SurfaceBitmap.MappingVectorEnum)
        End Set
    End Property
    Public Overrides Property MappingType() As N3DNode.XYZ2UV.MappingEnum
        Get
            Return MyBase.MappingType
        End Get
        Set(ByVal value As N3DNode.XYZ2UV.MappingEnum)
            ' Cylindrical and Planar are dropped without an error, and the previous mapping stays
            ' in place. Any other value, such as Spherical, is passed on to the base.
            If value <> N3DNode.XYZ2UV.MappingEnum.Cylindrical And value <> N3DNode.XYZ2UV.MappingEnum.Planar Then
                MyBase.MappingType = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Three entries are added, newest first. Versions 2.1 and 2.0 reference SurfaceBitmap 1.1 and
    ''' 1.0 under the prefix "sb". Version 1.0 has no SurfaceBitmap schema and gives BaseNode an
    ''' empty prefix instead of "bn".
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim SubSchema As N3DXML.N3DSchemaType
        Dim MySchema As N3DXML.N3DSchemaType

        'schema versione 2.1
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.EnvironmentBitmap", "Schemas/N3Dv1.N3DShader.EnvironmentBitmap.v2.1.xsd", Nothing, 2.1, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        'Subportion
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.1.xsd", Nothing, 1.1, "sb")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)
        'schema versione 2.0
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.EnvironmentBitmap", "Schemas/N3Dv1.N3DShader.EnvironmentBitmap.v2.0.xsd", Nothing, 2.0, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        'Subportion
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.SurfaceBitmap", "Schemas/N3Dv1.N3DShader.SurfaceBitmap.v1.0.xsd", Nothing, 1.0, "sb")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)

        'schema versione 1.0
        SubSchema = New N3DXML.N3DSchemaType("N3Dv1.N3DShader.EnvironmentBitmap", "Schemas/N3Dv1.N3DShader.EnvironmentBitmap.v1.0.xsd", Nothing, 1.0, "")
        'schemi comuni
        SubSchema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)
        MySchema = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, "")
        SubSchema.InnerSchemas.Add(MySchema)

        Schemas.Add(SubSchema)
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' The arguments are ignored; the fixed tag and the type "nt:n3dsurfacebmp" are the same
        ' ones BumpBitmap writes.
        MyBase.SetWriterMainTag("n3dnode", "bn", "N3Dv1.N3DNode.BaseNode", "nt:n3dsurfacebmp", "nt", True)
    End Sub
End Class
End Namespace
