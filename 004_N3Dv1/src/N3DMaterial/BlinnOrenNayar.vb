' Defines a surface material that pairs a Blinn specular BRDF with an Oren-Nayar diffuse BRDF and
' gives the instance its default name, specular intensity and base color. The constructor runs the
' module-level initialization first and then the private Initialize. Clear resets the base state
' and then runs the same Initialize, so a cleared material ends up with the same defaults as a new
' one. SetSchemas appends one XML schema descriptor for each serialized version, from 2.3 down to
' 1.0. Each descriptor carries the inner schemas that its version's document refers to.
#Region " Imports "

Imports N3Dv1.N3DBRDF

#End Region

Namespace N3DMaterial

    ''' <summary>
    '''   BlinnOrenNayar材料
    ''' </summary>
    Public Class BlinnOrenNayar
        Inherits Surface

#Region " Fields "

#End Region

#Region " Constructors "

        ''' <summary>
        '''   创建实例.
        ''' </summary>
        Public Sub New()
            ' The module-level initialization runs before this instance's own defaults are
            ' applied, and that order is kept on every construction.
            Call modNow3D.Initialize()
            Call Initialize()
        End Sub

#End Region

#Region " Method "

        ''' <summary>
        '''   初始化.
        ''' </summary>
        Private Sub Initialize()
            ' Any failure while setting defaults is rethrown as the library's own exception type,
            ' built from the caught exception.
            Try
                m_Name = "BlinnOrenNayar"
                ' Both BRDF objects get a namespace with prefix mt and this material's full type
                ' name. That is the same type name used for every outer descriptor in SetSchemas.
                ' Each call creates fresh BRDF instances, so Clear replaces the previous ones
                ' instead of reusing them.
                Me.BRDFS = New N3DBRDF.Blinn(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.BlinnOrenNayar"))
                Me.BRDFD = New N3DBRDF.OrenNayar(New N3DXML.N3DNameSpace("mt", "N3Dv1.N3DMaterial.BlinnOrenNayar"))
                ' The specular map starts at half intensity (0.5 as a Single).
                m_SpecularMap.Intensity = 0.5F
                ' The default base color is set through the color map's input connection, not on
                ' the map directly. Color.FromArgb with three arguments yields an opaque color,
                ' alpha 255.
                m_ColorMap.InConnection.SetValue(N3DColor.ColorF.BuildByColor(Color.FromArgb(150, 175, 200)))
            Catch ex As Exception
                Throw New Global.N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        '''   清除并重新初始化.
        ''' </summary>
        Public Overrides Sub Clear()
            ' The same wrapping as Initialize applies, so a failure in either the base Clear or
            ' the re-initialization surfaces as the library exception.
            Try
                ' The base state is cleared first and Initialize runs afterwards, so the defaults
                ' written by Initialize are the values left in place.
                Call MyBase.Clear()
                Call Initialize()
            Catch ex As Exception
                Throw New Global.N3Dv1.N3DException.Exception(ex)
            End Try
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' This class holds nothing of its own to release; the work is deferred to the base
        ''' Dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
            End If

            Call MyBase.Dispose(disposing)
            ' The flag is set after the base call, whatever its previous value, so a repeated call
            ' still reaches the base Dispose.
            Me.m_Disposed = True
        End Sub

#End Region

#End Region

#Region " Schema "

        ''' <summary>
        ''' Appends to the caller's list without clearing it, adding six descriptors in descending
        ''' version order. Each descriptor takes a type name, an xsd path, Nothing, a numeric
        ''' version and a prefix. The outer descriptor's prefix is empty, while inner entries use
        ''' su, mat and bn where the schema needs them.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of N3DXML.N3DSchemaType))
            Dim RS As N3DXML.N3DSchemaType

            'N3Dv1.N3DMaterial.BlinnOrenNayar v2.3
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v2.3.xsd", Nothing, 2.3, String.Empty)
            ' Version 2.3: the inner list is created fresh for each descriptor because RS is
            ' reused for every version below.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            ' In the 2.x descriptors the Surface schema tracks the material's own version (here
            ' 2.3 with 2.3), while most other inner schemas stay at fixed versions.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.3.xsd", Nothing, 2.3, "su"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement

            ' The material connection schema appears only in the 2.1 to 2.3 descriptors.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))

            ' From 2.1 onward, this single BRDF connection schema takes the place of the separate
            ' BaseBRDF, BaseBRDFD, BaseBRDFS, Blinn and OrenNayar schemas listed by 2.0 and
            ' earlier.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))

            ' The 2.1 to 2.3 descriptors add the Point3D, Single and Color map schemas beside
            ' Maps. Version 2.0 lists only Maps v2.0, and 1.0 uses Maps v1.0.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            ' The descriptor is added only after its inner list is complete.
            Schemas.Add(RS)

            'N3Dv1.N3DMaterial.BlinnOrenNayar  v2.2
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v2.2.xsd", Nothing, 2.2, String.Empty)
            ' Version 2.2: the inner list matches 2.3 except that Surface points to its v2.2 xsd
            ' with version 2.2.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.2.xsd", Nothing, 2.2, "su"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            Schemas.Add(RS)

            'N3Dv1.N3DMaterial.BlinnOrenNayar  v2.1
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v2.1.xsd", Nothing, 2.1, "")
            ' Version 2.1: the same layout again, with Surface at 2.1.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.1.xsd", Nothing, 2.1, "su"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", Nothing, 2, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            Schemas.Add(RS)

            'N3Dv1.N3DMaterial.BlinnOrenNayar  v2.0
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v2.0.xsd", Nothing, 2, "")
            ' Version 2.0 predates the connection schemas for materials and BRDFs and the typed
            ' map schemas. Instead it lists the BRDF base schemas and the Blinn and OrenNayar
            ' schemas at 1.1. BaseMaterial is already at 2.0 with prefix mat, and Surface at 2.0
            ' with prefix su.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", Nothing, 1, ""))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v2.0.xsd", Nothing, 2, "su"))

            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, "bn"))

            ' These three BRDF base schemas at 1.1 are shared with the 1.1 descriptor below.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            ' The concrete BRDF schemas are named after the Blinn and OrenNayar types created in
            ' Initialize, matching the pair this material uses.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))
            Schemas.Add(RS)

            'N3Dv1.N3DMaterial.BlinnOrenNayar  v1.1
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v1.1.xsd", Nothing, 1.1, "")
            ' Version 1.1: BaseMaterial and Surface move to 1.1. BaseNode is listed without the bn
            ' prefix that the 2.x descriptors give it. No connection schemas are included apart
            ' from Connections.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.1.xsd", Nothing, 1.1, "su"))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", Nothing, 2, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            ' The Blinn and OrenNayar schemas are at 1.1 here, the same as in the 2.0 descriptor.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(RS)

            'N3Dv1.N3DMaterial.BlinnOrenNayar   v1.0
            RS = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BlinnOrenNayar", "Schemas/N3Dv1.N3DMaterial.BlinnOrenNayar.v1.0.xsd", Nothing, 1, "")
            ' Version 1.0: every material and BRDF schema is at 1.0, including Maps. Only Element
            ' and Connections keep the same entries as every other descriptor.
            RS.InnerSchemas = New List(Of N3DXML.N3DSchemaType)
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1, "")) 'N3Dv1.N3DElement
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", Nothing, 1, "mat"))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", "Schemas/N3Dv1.N3DMaterial.Surface.v1.0.xsd", Nothing, 1, "su"))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1, ""))

            ' In the 1.0 descriptor the concrete BRDF schemas point to their v1.0 xsd files with
            ' version 1.
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Blinn", "Schemas/N3Dv1.N3DBRDF.Blinn.v1.0.xsd", Nothing, 1, ""))
            RS.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.OrenNayar", "Schemas/N3Dv1.N3DBRDF.OrenNayar.v1.0.xsd", Nothing, 1, ""))
            ' The oldest descriptor is appended last, so the list ends with version 1.0.
            Schemas.Add(RS)
        End Sub

#End Region

    End Class

End Namespace
