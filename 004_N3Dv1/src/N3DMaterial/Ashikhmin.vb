' Defines a material derived from Surface that sets its own defaults: the name, a specular and a
' diffuse BRDF object, the specular intensity and the base color. The constructor and Clear both
' go through the private Initialize, so a cleared instance gets the same defaults as a freshly
' built one. SetSchemas adds one schema descriptor to a caller-supplied list for each XML format
' version this material accepts, newest first. Each descriptor carries the nested schemas that its
' version's document refers to. Setup errors are rethrown as N3DException.Exception.
Namespace N3DMaterial
''' <summary>
''' m_Name, m_SpecularMap, m_ColorMap, BRDFS and BRDFD are not declared here, so they come from
''' Surface or its bases; this class only assigns them.
''' </summary>
Public Class Ashikhmin
    Inherits Surface
    ''' <summary>
    ''' modNow3D.Initialize runs before this instance's own setup, so module-level setup is done
    ''' before any field below is written.
    ''' </summary>
    Public Sub New()
        modNow3D.Initialize()
        Initialize()
    End Sub
    ''' <summary>
    ''' The single place where this material's defaults are written, shared by New and Clear so both
    ''' paths produce identical state.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "Ashikhmin"

            ' Both BRDF objects get a namespace with prefix "mt" and the same qualified name as
            ' the top-level schema entries in SetSchemas. BRDFS receives the Ashikhmin model and
            ' BRDFD the Lambert model.
            Me.BRDFS = New N3DBRDF.Ashikhmin(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.Ashikhmin"))
            Me.BRDFD = New N3DBRDF.Lambert(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.Ashikhmin"))

            ' The specular default is set directly on the map's Intensity. The color default below
            ' goes through the color map's input connection instead.
            m_SpecularMap.Intensity = 0.5
            ' Color.FromArgb with three arguments gives an opaque color, alpha 255 with red 200,
            ' green 175 and blue 150. BuildByColor then converts it to the engine's ColorF before
            ' it becomes the connection's value.
            m_ColorMap.InConnection.SetValue(N3DColor.ColorF.BuildByColor(Color.FromArgb(200, 175, 150)))
        Catch ex As Exception
            ' Any failure during setup, including one thrown by the BRDF constructors, reaches
            ' callers as N3DException.Exception built from the caught exception.
            Throw New N3DException.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the material and then reapplies this class's defaults. The base Clear runs first, so
    ''' the values Initialize writes are the last ones applied. If the order were swapped, the base
    ''' reset would run after Initialize and could overwrite the Ashikhmin-specific name, BRDFs,
    ''' intensity and color.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As Exception
            ' Exceptions from either the base Clear or Initialize are wrapped the same way as in
            ' Initialize.
            Throw New N3DException.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Adds descriptors to the given list without clearing it, so calling it twice adds every
    ''' version twice. Six entries are added, in descending version order: 2.3, 2.2, 2.1, 2.0, 1.1,
    ''' 1.0. Each entry gets a fresh InnerSchemas list, so entries share no list.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
        Dim SchemaT As N3DXML.N3DSchemaType
        ' Arguments are the type's qualified name, the relative .xsd path, Nothing, the version as
        ' a number and a prefix. The outer entries always pass an empty prefix.
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v2.3.xsd", Nothing, 2.3, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        ' Among the inner schemas, only Surface ("su"), BaseNode ("bn") and BaseMaterial ("mat")
        ' carry a prefix. In the 2.1 to 2.3 entries, Surface's version tracks the outer version,
        ' so 2.3 pairs with Surface v2.3.
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.3.xsd", Nothing, 2.3, "su"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        ' The 2.3 descriptor is complete here. Later assignments to SchemaT create new objects and
        ' leave this one in the list unchanged.
        Schemas.Add(SchemaT)

        ' Same inner list as 2.3 except that Surface is v2.2. BaseMaterial stays at v2.0, and the
        ' map and connection schemas stay the same.
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v2.2.xsd", Nothing, 2.2, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.2.xsd", Nothing, 2.2, "su"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        Schemas.Add(SchemaT)

        ' Same inner list as 2.2 except that Surface is v2.1.
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v2.1.xsd", Nothing, 2.1, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.1.xsd", Nothing, 2.1, "su"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        Schemas.Add(SchemaT)

        ' From this version down, the inner list names the BRDF schemas directly: BaseBRDF,
        ' BaseBRDFD, BaseBRDFS, Ashikhmin and Lambert. It does not name Connection.BRDF, and it
        ' has no Point3D, Single or Color map schemas. Surface matches the outer version at v2.0.
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v2.0.xsd", Nothing, 2.0, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.0.xsd", Nothing, 2.0, "su"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
        ' The BRDF-related schemas in this entry are all at version 1.1, one step below the
        ' material's own 2.0.
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        Schemas.Add(SchemaT)

        ' Compared with 2.0, this entry drops Connection.Material. BaseMaterial and Surface move
        ' to v1.1, and BaseNode gets an empty prefix instead of "bn".
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v1.1.xsd", Nothing, 1.1, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.1.xsd", Nothing, 1.1, "su"))
        ' BaseNode has the same v1.0 file as in the newer entries, but a blank prefix, so
        ' documents of this version are described without the "bn" prefix.
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
        ' Maps stays at v2.0 even in this 1.1 entry. Only the 1.0 entry below switches it to v1.0.
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
        Schemas.Add(SchemaT)

        ' The oldest entry, in which every inner schema is at version 1.0, including Maps,
        ' BaseMaterial, Surface and the BRDF schemas.
        SchemaT = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Ashikhmin", "Schemas/N3Dv1.N3DMaterial.Ashikhmin.v1.0.xsd", Nothing, 1.0, "")
        SchemaT.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0, ""))
        ' BaseMaterial keeps the "mat" prefix in every entry, from 1.0 through 2.3.
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", Nothing, 1.0, "mat"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.0.xsd", Nothing, 1.0, "su"))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Ashikhmin", "Schemas/N3Dv1.N3DBRDF.Ashikhmin.v1.0.xsd", Nothing, 1.0, ""))
        SchemaT.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.0.xsd", Nothing, 1.0, ""))
        ' After this last Add, the caller's list has grown by exactly six Ashikhmin descriptors.
        Schemas.Add(SchemaT)
    End Sub
End Class
End Namespace
