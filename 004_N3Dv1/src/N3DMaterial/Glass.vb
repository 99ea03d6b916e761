' Glass is a Surface material with fixed defaults: a Blinn specular BRDF, a Lambert diffuse BRDF,
' a gray color map and a partly weighted opacity map. The constructor and Clear both end in the
' private Initialize, so a new instance and a cleared one hold the same defaults. Any failure
' while setting defaults or clearing is rethrown wrapped in N3DException.Exception. Dispose
' releases the specular BRDF before handing off to Surface. SetSchemas adds one XML schema
' descriptor for each Glass format version, newest first, each listing the schemas it depends on.
Imports System.Drawing

Namespace N3DMaterial
    ''' <summary>
    ''' Surface material whose specular and diffuse BRDFs and map defaults are set in code rather
    ''' than passed in.
    ''' </summary>
    Public Class Glass
        Inherits Surface

        'Context
        Public Sub New()
            ' The module-wide Initialize runs before any of this instance's defaults are set, so
            ' whatever it prepares is in place when the BRDFs and maps are built.
            Call N3Dv1.modNow3D.Initialize()

            ' Applies the Glass defaults to the state the base constructor left.
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Shared by the constructor and Clear; every value it sets is overwritten unconditionally,
        ''' so calling it again after a base reset restores the same Glass state.
        ''' </summary>
        Private Sub Initialize()
            ' Any exception from building a BRDF or setting a map value ends up wrapped in
            ' N3DException.Exception, with the original exception passed to it.
            Try
                ' m_Name is set directly, without going through any property.
                m_Name = "Glass"
                'All surfaces have to define an BRDF specular
                'BRDF specular
                Me.BRDFS = New N3DBRDF.Blinn(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.Glass"))
                ' The diffuse BRDF gets its own N3DNameSpace instance with the same "mt" prefix
                ' and type name as the specular one, rather than sharing that object.
                Me.BRDFD = New N3DBRDF.Lambert(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.Glass"))
                'Specular Map Intensity
                Me.m_SpecularMap.Intensity = 0.5
                ' The three-argument Color.FromArgb gives full alpha, so the base color is an
                ' opaque mid gray with red, green and blue all at 100.
                Me.m_ColorMap.InConnection.SetValue(N3DColor.ColorF.BuildByColor(Color.FromArgb(100, 100, 100)))
                ' The opacity input is red 255 with green and blue at 100, weighted by an
                ' intensity of 0.3 on the next line, which is lower than the specular map's 0.5.
                Me.m_OpacityMap.InConnection.SetValue(N3DColor.ColorF.BuildByColor(Color.FromArgb(255, 100, 100)))
                Me.m_OpacityMap.Intensity = 0.3
            Catch ex As Exception
                ' The caught exception is passed into the wrapper instead of being rethrown bare.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        'Overrides
        Public Overrides Sub Clear()
            ' The base Clear runs first and Initialize second, so the Glass defaults are what
            ' remains after the reset rather than being wiped by it.
            Try
                'Ages
                Call MyBase.Clear()

                'Class
                Call Initialize()
            Catch ex As Exception
                ' Failures from either the base reset or the re-initialization surface as the same
                ' wrapped exception type.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

#Region "IDisposable Members"

        ''' <summary>
        ''' Releases the specular BRDF once, then always defers to the base Dispose, and only then
        ''' marks this instance disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Only the first call does Glass-specific cleanup; the base Dispose still runs on
            ' every call.
            If Not m_Disposed Then
                ' When called from a finalizer, disposing is False, so other managed objects are
                ' not touched and the reference is only cleared.
                If disposing Then
                    ' A BRDF that was never created or was already cleared is skipped.
                    If Not m_BRDFS Is Nothing Then
                        Call m_BRDFS.Dispose()
                    End If
                End If

                'End
                m_BRDFS = Nothing
            End If

            'Ages
            Call MyBase.Dispose(disposing)

            'Class
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Appends descriptors to the caller's list without clearing it; calling it twice adds
        ''' every version twice. Each descriptor takes a name, a relative .xsd path, Nothing, a
        ''' numeric version, and a prefix, with an empty prefix where none is given.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            ' Reused for each version; once added, a descriptor is owned by the list, and the
            ' variable is reassigned to the next one.
            Dim Schema As N3DXML.N3DSchemaType

            ' Version 2.3 is the newest: its Surface dependency is also 2.3 with prefix "su", and
            ' the map schemas for Point3D, Single and Color are listed separately.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v2.3.xsd", Nothing, 2.3, "")
            ' Each version gets a fresh inner list, so no two descriptors share a dependency list.
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            ' The descriptor goes into the caller's list only after its inner list is filled.
            Schemas.Add(Schema)

            ' Same dependencies as 2.3 except that the Surface schema is version 2.2.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v2.2.xsd", Nothing, 2.2, "")
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.2.xsd", Nothing, 2.2, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)

            ' Again matches 2.3 apart from Surface, which is 2.1 here.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v2.1.xsd", Nothing, 2.1, "")
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.1.xsd", Nothing, 2.1, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)

            ' Version 2.0 lists the BRDF schemas, the base, diffuse and specular ones plus Blinn
            ' and Lambert, all at 1.1, in place of the Connection.BRDF schema the newer versions
            ' use, and has no separate Point3D, Single or Color map schemas.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v2.0.xsd", Nothing, 2, "")
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.0.xsd", Nothing, 2, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            ' From this version down, each BRDF type has its own schema entry rather than a single
            ' BRDF connection schema.
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(Schema)

            ' Version 1.1 has BaseMaterial and Surface at 1.1, leaves out the Material connection
            ' schema, and gives BaseNode an empty prefix instead of "bn".
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v1.1.xsd", Nothing, 1.1, "")
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            ' The BaseMaterial dependency follows the Glass version here, 1.1, while Glass 2.0 and
            ' above all point at BaseMaterial 2.0.
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.1.xsd", Nothing, 1.1, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(Schema)

            ' Version 1.0 is the oldest, and every dependency in it is 1.0, including Maps, which
            ' is 2.0 in every newer Glass version.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Glass", "Schemas/N3Dv1.N3DMaterial.Glass.v1.0.xsd", Nothing, 1, "")
            Schema.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", Nothing, 1, "mat"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.0.xsd", Nothing, 1, "su"))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1, ""))
            ' Maps v1.0 appears only in this oldest entry.
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.0.xsd", Nothing, 1, ""))
            Schema.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", "Schemas/N3Dv1.N3DBRDF.Lambert.v1.0.xsd", Nothing, 1, ""))
            ' The 1.0 descriptor is added last, so the list ends with versions 2.3, 2.2, 2.1, 2.0,
            ' 1.1 and 1.0 in that order after anything it already held.
            Schemas.Add(Schema)
        End Sub

#End Region

    End Class
End Namespace
