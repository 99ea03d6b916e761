Option Strict On
Option Explicit On 

Imports N3Dv1.N3DXML

Namespace N3DMaterial
    ''' <summary>
    ''' Material that pairs a Phong BRDF for the specular part with a Lambert BRDF for the diffuse
    ''' part. It starts at half specular strength with an empty colour map, and it lists every Phong
    ''' schema version it can read.
    ''' </summary>
    Public Class Phong
        Inherits Surface

        ''' <summary>
        ''' Parameterless constructor. VB runs the Surface constructor implicitly before this body.
        ''' Any value that construction leaves in m_Name, BRDFS, BRDFD or the specular intensity is
        ''' replaced once Initialize runs below.
        ''' </summary>
        Public Sub New()
            ' This runs on every construction and before this class's Initialize, so the module
            ' set-up comes ahead of any field this material assigns.
            Call modNow3D.Initialize()
            ' Initialize is Private, so it cannot be overridden, and this call always reaches the
            ' Phong version. If it throws, the N3DException.Exception leaves New and the caller
            ' gets no instance.
            Call Initialize()
        End Sub

        ''' <summary>
        ''' Shared by the constructor and Clear, so the values set here are both the initial state
        ''' and the state Clear restores.
        ''' </summary>
        Private Sub Initialize()

            ' Any failure in this set-up reaches the caller only as an N3DException.Exception
            ' built from the caught exception.
            Try
                '---------------------------------------------------------------------
                'Nom
                '---------------------------------------------------------------------
                m_Name = "Phong"

                '---------------------------------------------------------------------
                'SBRDF
                '---------------------------------------------------------------------
                BRDFS = New N3DBRDF.Phong(New N3DNameSpace("mt", "N3Dv1.N3DMaterial.Phong"))

                '---------------------------------------------------------------------
                'DBRDF
                '---------------------------------------------------------------------
                BRDFD = New N3DBRDF.Lambert(New N3DNameSpace("mt", "N3Dv1.N3DMaterial.Phong"))

                '---------------------------------------------------------------------
                'Specular
                '---------------------------------------------------------------------
                m_SpecularMap.Intensity = 0.5!
                ' Specular intensity is set to 0.5 just above, meaning half-strength highlights.
                ' The colour map is then emptied, so a new or cleared Phong starts with no base
                ' colour.
                m_ColorMap.Clear()

            Catch ex As Exception
                ' The steps above run in order. A failure part-way, for example in
                ' m_ColorMap.Clear, leaves the earlier assignments in place: the name and both new
                ' BRDF objects stay set, and the intensity is already 0.5.
                Throw New N3DException.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' The base reset runs before Initialize so the Phong defaults are applied last: the name,
        ''' both BRDFs, specular intensity 0.5 and the emptied colour map. In the other order the
        ''' base reset could overwrite them.
        ''' </summary>
        Public Overrides Sub Clear()

            ' Clear and Initialize both turn any failure into N3DException.Exception. SetSchemas
            ' below has no Try block, so its failures keep their original exception type.
            Try
                ' If the base reset throws, Initialize never runs. The material then keeps
                ' whatever state the base reset reached, without the Phong defaults being
                ' reapplied.
                MyBase.Clear()
                ' Initialize builds new N3DBRDF.Phong and N3DBRDF.Lambert objects on every call.
                ' After Clear, references other code kept to the previous BRDFS or BRDFD no longer
                ' point at this material's BRDFs.
                Call Me.Initialize()
            Catch ex As Exception
                ' An exception from Initialize is already an N3DException.Exception and gets
                ' wrapped a second time here. Failures from MyBase.Clear are wrapped only once.
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' This appends and never clears. Each call adds six entries to the caller's list, newest
        ''' first: 2.3, 2.2, 2.1, 2.0, 1.1, 1.0. Calling it twice on the same list gives each
        ''' version twice. Schemas must already be assigned, or the first Schemas.Add fails.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))
            ' Schema holds the Phong entry being built. It is reassigned once per version, and
            ' each reassignment comes after the previous entry's Schemas.Add. The caller's list
            ' therefore receives six separate objects.
            Dim Schema As N3DXML.N3DSchemaType
            ' One variable is reused for every inner schema. Each Add keeps the instance just
            ' built, and the next New replaces only the variable, not the stored entry.
            Dim i As N3DXML.N3DSchemaType

            ' The Single version and the "v2.3" in the file path are written separately, and
            ' nothing here checks that they agree.
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v2.3.xsd", _
                                              Nothing, 2.3!, "")
            ' Each version gets a fresh list, so no version shares its inner-schema entries with
            ' another.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            ' In every entry the Surface version equals the Phong version it belongs to: 2.3 here,
            ' then 2.2, 2.1, 2.0, 1.1 and 1.0. Keep them paired when adding a version.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v2.3.xsd", _
                                         Nothing, 2.3!, "su")
            ' List.Add keeps insertion order, so each inner list comes out exactly in the order
            ' written here. In the 2.1 to 2.3 entries Surface is added first; from 2.0 down,
            ' N3DElement comes first.
            Schema.InnerSchemas.Add(i)

            ' N3DElement has no version in its file name and is listed at 1.0 in every entry.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' Connection.Material is listed in the four 2.x entries only; the 1.1 and 1.0 entries
            ' leave it out.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                         "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' BaseNode's file and version are the same v1.0 in all six entries; only its last
            ' argument changes between them.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "bn")
            Schema.InnerSchemas.Add(i)

            ' The 2.1, 2.2 and 2.3 entries list the same inner schemas at the same versions,
            ' except for Surface. That includes BaseMaterial 2.0 and the 2.0 map schemas.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", _
                                         Nothing, 2.0!, "mat")
            ' BaseMaterial and Surface pass non-empty last arguments, "mat" and "su", in all six
            ' entries. Apart from them, only BaseNode in the 2.x entries passes one; every other
            ' inner schema passes an empty string.
            Schema.InnerSchemas.Add(i)

            ' Connection.BRDF stands where the older entries list the individual BRDF schemas, and
            ' its version stays 1.0 in 2.1, 2.2 and 2.3.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", _
                                         "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' Maps points at the v2.0 file in every entry from 1.1 upward.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            ' Point3D, Single and Color appear only in the 2.1 to 2.3 entries, each at version 2.0
            ' with a v2.0 file.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", _
                                         "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", _
                                         "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", _
                                         "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            ' Connections stays at the v1.0 file and version 1.0 in every entry, from 2.3 down to
            ' 1.0.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' The 2.3 entry is added first, so it is the earliest of this call's six entries in
            ' the caller's list. The versions are Single literals: 2.3! widened to Double is about
            ' 2.2999999523, not 2.3, so comparisons against these numbers need Single values.
            Schemas.Add(Schema)

            '---------------------------------------------------------------------
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v2.2.xsd", _
                                              Nothing, 2.2!, "")
            ' Only four values differ from the 2.3 block: the Phong file and version, and the
            ' Surface file and version, all 2.2 here. Every other inner line is the same.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            ' Surface is at 2.2 here and passes the same "su" argument as in every other entry.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v2.2.xsd", _
                                         Nothing, 2.2!, "su")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                         "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "bn")
            Schema.InnerSchemas.Add(i)

            ' The same BaseMaterial 2.0 line appears in the 2.0, 2.1, 2.2 and 2.3 entries. Each
            ' block builds its own instance, so editing it in one block leaves the others
            ' unchanged.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", _
                                         Nothing, 2.0!, "mat")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", _
                                         "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", _
                                         "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", _
                                         "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", _
                                         "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' The second entry is added, after 2.3 and before 2.1.
            Schemas.Add(Schema)

            '---------------------------------------------------------------------
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v2.1.xsd", _
                                              Nothing, 2.1!, "")
            ' 2.1 is the oldest entry that uses Connection.BRDF and the Point3D, Single and Color
            ' map schemas.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            ' Surface is at 2.1 here, in step with the Phong version of this entry.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v2.1.xsd", _
                                         Nothing, 2.1!, "su")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                         "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "bn")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", _
                                         Nothing, 2.0!, "mat")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.BRDF", _
                                         "Schemas/N3Dv1.N3DNode.Connection.BRDF.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Point3D", _
                                         "Schemas/N3Dv1.N3DMap.Point3D.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Single", _
                                         "Schemas/N3Dv1.N3DMap.Single.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Color", _
                                         "Schemas/N3Dv1.N3DMap.Color.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' After this Add, the entries from this call sit in the caller's list as 2.3, 2.2,
            ' 2.1.
            Schemas.Add(Schema)

            '---------------------------------------------------------------------
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v2.0.xsd", _
                                              Nothing, 2.0!, "")
            ' 2.0 shares the BaseMaterial 2.0, Maps 2.0 and Connection.Material 1.0 lines with the
            ' newer entries, and the BRDF 1.1 lines with the 1.1 entry.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            ' From 2.0 down, the BRDF schemas are listed directly: BaseBRDF, BaseBRDFD, BaseBRDFS,
            ' Phong and Lambert. From 2.1 up they give way to Connection.BRDF plus the Point3D,
            ' Single and Color map schemas.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connection.Material", _
                                         "Schemas/N3Dv1.N3DNode.Connection.Material.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' From here down the order differs from the 2.1 to 2.3 entries: BaseMaterial is added
            ' before Surface, and Surface comes after Connection.Material.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v2.0.xsd", _
                                         Nothing, 2.0!, "mat")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v2.0.xsd", _
                                         Nothing, 2.0!, "su")
            Schema.InnerSchemas.Add(i)

            ' The "bn" argument for BaseNode starts with this 2.0 entry; the 1.1 and 1.0 entries
            ' pass an empty string instead.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "bn")
            Schema.InnerSchemas.Add(i)

            ' BaseBRDF, BaseBRDFD and BaseBRDFS stay at 1.1 here, as in the 1.1 entry, even though
            ' this Phong entry is 2.0.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            ' Maps is at v2.0 here, the same file and version the 2.1 to 2.3 entries list.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' These two schema names match the N3DBRDF.Phong and N3DBRDF.Lambert types that
            ' Initialize builds for BRDFS and BRDFD. From 2.1 up they are no longer listed by
            ' name.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", _
                                         "Schemas/N3Dv1.N3DBRDF.Phong.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", _
                                         "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' After this Add, the entries from this call read 2.3, 2.2, 2.1, 2.0.
            Schemas.Add(Schema)

            '---------------------------------------------------------------------
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v1.1.xsd", _
                                              Nothing, 1.1!, "")
            ' 1.1 is the newest entry without Connection.Material; Connections is the only node
            ' connection schema it lists.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)


            ' Compared with 1.0, this entry moves BaseMaterial, Surface and all BRDF schemas to
            ' 1.1, and points Maps at v2.0 rather than v1.0.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.1.xsd", _
                                         Nothing, 1.1!, "mat")
            Schema.InnerSchemas.Add(i)


            ' Surface is at 1.1 with its v1.1 file, in step with the Phong version of this entry.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v1.1.xsd", _
                                         Nothing, 1.1!, "su")
            Schema.InnerSchemas.Add(i)

            ' BaseNode's last argument is empty here, unlike the 2.x entries.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            ' Maps is the only inner schema of this entry at version 2.0. Every other one here is
            ' at 1.0 or 1.1.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v2.0.xsd", _
                                         Nothing, 2.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", _
                                         "Schemas/N3Dv1.N3DBRDF.Phong.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", _
                                         "Schemas/N3Dv1.N3DBRDF.Lambert.v1.1.xsd", _
                                         Nothing, 1.1!, "")
            Schema.InnerSchemas.Add(i)

            ' The fifth entry is added; only 1.0 remains.
            Schemas.Add(Schema)

            '---------------------------------------------------------------------
            Schema = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Phong", _
                                              "Schemas/N3Dv1.N3DMaterial.Phong.v1.0.xsd", _
                                              Nothing, 1.0!, "")
            ' The 1.0 entry has the same eleven inner schemas, in the same order and with the same
            ' last arguments, as 1.1. Only the files and versions differ.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DElement", _
                                         "Schemas/N3Dv1.N3DElement.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)


            ' The 1.0 entry is the only one in which every inner schema, Maps included, is at
            ' version 1.0.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.BaseMaterial", _
                                         "Schemas/N3Dv1.N3DMaterial.BaseMaterial.v1.0.xsd", _
                                         Nothing, 1.0!, "mat")
            Schema.InnerSchemas.Add(i)


            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMaterial.Surface", _
                                         "Schemas/N3Dv1.N3DMaterial.Surface.v1.0.xsd", _
                                         Nothing, 1.0!, "su")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", _
                                         "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' All three base BRDF schemas drop to their v1.0 files here.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDF", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDF.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFD", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFD.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.BaseBRDFS", _
                                         "Schemas/N3Dv1.N3DBRDF.BaseBRDFS.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DMap.Maps", _
                                         "Schemas/N3Dv1.N3DMap.Maps.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", _
                                         "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' The Phong and Lambert BRDF schemas are at 1.0 here, one step below the 1.1 used by
            ' the 1.1 and 2.0 entries.
            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Phong", _
                                         "Schemas/N3Dv1.N3DBRDF.Phong.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            i = New N3DXML.N3DSchemaType("N3Dv1.N3DBRDF.Lambert", _
                                         "Schemas/N3Dv1.N3DBRDF.Lambert.v1.0.xsd", _
                                         Nothing, 1.0!, "")
            Schema.InnerSchemas.Add(i)

            ' The oldest version is appended last, which completes the newest-first order. Nothing
            ' is sorted, so that order comes only from the order of these blocks.
            Schemas.Add(Schema)
        End Sub
    End Class
End Namespace
