' Defines the scene objects that each wrap one shape, either a generated primitive or a mesh
' loaded from a file. Every class builds its shape, name and color in a private Initialize
' bracketed by g_UndoManager.LockPush and UnLockPush, and rewraps any failure as an
' N3DException.Exception. Each class overrides Shape with an empty setter, so the shape created at
' construction stays in place, and the typed properties cast Shape back to that concrete type and
' forward to it. The import classes scale the object uniformly so the loaded mesh's native
' bounding-box diagonal spans 4000 units.
Imports System.Design
Imports System.Drawing.Design
Imports System.ComponentModel
Imports N3Dv1.N3DEvent
Imports N3Dv1.N3DShape
Imports N3Dv1.N3DShape.Primitive
Imports N3Dv1.N3DColor
Imports N3Dv1.N3DUndo
Imports N3Dv1.AttributeEditors

Namespace N3DInstance.N3DObject

    ''' <summary>
    ''' Scene object holding a cylinder primitive whose detail level stays editable through Details.
    ''' </summary>
    Public Class Cylinder
        Inherits [Object]

#Region "Constructors & Inintialization"

        ''' <summary>
        ''' The default constructor uses a detail level of 16, the same as Disc, Sphere and
        ''' PlaneNurbs.
        ''' </summary>
        Public Sub New()
            Initialize(16)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            Initialize(v_Details)
        End Sub

        ''' <summary>
        ''' The level returned by LockPush is handed back to UnLockPush in Finally, so the lock is
        ''' released even when building the primitive throws.
        ''' </summary>
        Private Sub Initialize(ByVal v_Details As Integer)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                ' The assignment goes through MyBase because this class's own Shape setter
                ' discards values.
                MyBase.Shape = New N3DShape.Primitive.Cylinder(v_Details)
                Name = "Cylinder"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(0, 128, 192))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Hidden from the property grid; the empty setter ignores assignments, so the casts in
        ''' Details always target the primitive created in Initialize.
        ''' </summary>
        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        Public Property Details() As Integer
            Get
                ' The cast succeeds only because Initialize stored a Primitive.Cylinder; reading
                ' and writing both go straight to the primitive's Details.
                Return CType(Shape, N3DShape.Primitive.Cylinder).Details
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.Cylinder).Details = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Scene object holding a disc primitive, built and edited the same way as Cylinder.
    ''' </summary>
    Public Class Disc
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize(16)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            Initialize(v_Details)
        End Sub

        Private Sub Initialize(ByVal v_Details As Integer)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                ' Stored through MyBase because the overriding setter below does nothing.
                MyBase.Shape = New N3DShape.Primitive.Disc(v_Details)
                Name = "Disc"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(160, 160, 50))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Hidden and read-only in effect, so the shape stays the Disc built in Initialize.
        ''' </summary>
        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        Public Property Details() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.Disc).Details
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.Disc).Details = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Scene object holding a geodesic sphere, with editable detail and base solid type.
    ''' </summary>
    Public Class GeoSphere
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            ' CInt(Math.Sqrt(16)) evaluates to 4, so the default GeoSphere starts at detail 4 with
            ' the Icosa base, not the 16 used by the other primitives.
            Initialize(CInt(Math.Sqrt(16)), N3Dv1.N3DShape.Primitive.GeoSphere.GeoEnum.Icosa)
        End Sub

        Public Sub New(ByVal v_Details As Integer, ByVal v_GeoType As N3Dv1.N3DShape.Primitive.GeoSphere.GeoEnum)
            Initialize(v_Details, v_GeoType)
        End Sub

#End Region

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        Public Property Details() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.GeoSphere).Details
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.GeoSphere).Details = Value
            End Set
        End Property

        ''' <summary>
        ''' Forwards the base solid choice to the GeoSphere shape; the cast relies on Initialize
        ''' having stored that type.
        ''' </summary>
        Public Property GeoType() As N3DShape.Primitive.GeoSphere.GeoEnum
            Get
                Return CType(Shape, N3DShape.Primitive.GeoSphere).GeoType
            End Get
            Set(ByVal Value As N3DShape.Primitive.GeoSphere.GeoEnum)
                CType(Shape, N3DShape.Primitive.GeoSphere).GeoType = Value
            End Set
        End Property

        ''' <summary>
        ''' Same undo bracket and exception wrapping as the other primitives, with the GeoType
        ''' passed through to the shape constructor.
        ''' </summary>
        Private Sub Initialize(ByVal v_Details As Integer, ByVal v_GeoType As N3DShape.Primitive.GeoSphere.GeoEnum)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.Primitive.GeoSphere(v_Details, v_GeoType)
                Name = "GeoSphere"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 255, 128))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Scene object for a mesh loaded through N3DShape.ImportCompatibility, rescaled to a fixed
    ''' size whenever its file name is set.
    ''' </summary>
    Public Class ImportCompatibility
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            ' The default constructor passes an empty file name to the shape.
            Initialize("")
        End Sub

        Public Sub New(ByVal v_strFileName As String)
            Initialize(v_strFileName)
        End Sub

#End Region

        ''' <summary>
        ''' The property grid edits this through FileNameEditorNO2.
        ''' </summary>
        <Editor(GetType(FileNameEditorNO2), GetType(UITypeEditor))> _
        Public Property FileName() As String
            Get
                Return CType(Shape, N3DShape.ImportCompatibility).FileName
            End Get
            Set(ByVal value As String)
                ' After the shape takes the new name, the object is rescaled from the shape's
                ' native bounds.
                CType(Shape, N3DShape.ImportCompatibility).FileName = value
                ' The uniform factor makes the native diagonal span 4000 units: a diagonal of 200
                ' gives 4000 / 200 = 20 on every axis.
                Dim sngScale As Single = 4000 / Shape.BoundNative.Diagonal
                Scale = New Point3D(sngScale, sngScale, sngScale)
            End Set
        End Property

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property


        ''' <summary>
        ''' Computes the initial scale from the freshly built shape before setting name and color,
        ''' all inside one undo bracket.
        ''' </summary>
        Private Sub Initialize(ByVal v_FileName As String)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.ImportCompatibility(v_FileName)
                Dim sngScale As Single = 4000 / Shape.BoundNative.Diagonal
                Scale = New Point3D(sngScale, sngScale, sngScale)

                Name = "ImportCompatibility"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 64))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Scene object for a NURBS surface loaded through N3DShape.ImportNurbs, with an editable
    ''' detail level.
    ''' </summary>
    Public Class ImportNurbs
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize(16, "")
        End Sub

        ''' <summary>
        ''' The public parameter order is file name then details, while Initialize takes details
        ''' first, so the arguments are swapped here.
        ''' </summary>
        Public Sub New(ByVal v_strFileName As String, ByVal v_Details As Integer)
            Initialize(v_Details, v_strFileName)
        End Sub

#End Region

        ''' <summary>
        ''' Maps to the shape's Detail member.
        ''' </summary>
        Public Property Details() As Integer
            Get
                Return CType(Shape, N3DShape.ImportNurbs).Detail
            End Get
            Set(ByVal value As Integer)
                CType(Shape, N3DShape.ImportNurbs).Detail = value
            End Set
        End Property

        ''' <summary>
        ''' Edited through FileNameEditorPTS; unlike the other importers, setting this applies no
        ''' rescale.
        ''' </summary>
        <Editor(GetType(FileNameEditorPTS), GetType(UITypeEditor))> _
        Public Property FileName() As String
            Get
                Return CType(Shape, N3DShape.ImportNurbs).FileName
            End Get
            Set(ByVal value As String)
                CType(Shape, N3DShape.ImportNurbs).FileName = value
            End Set
        End Property

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        Private Sub Initialize(ByVal v_Details As Integer, ByVal v_FileName As String)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                ' The default constructor gives detail 16 with an empty file name.
                MyBase.Shape = New N3DShape.ImportNurbs(v_Details, v_FileName)
                Name = "ImportNurbs"

                Color = ColorF.BuildByColor(System.Drawing.Color.DarkKhaki)

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Scene object for a mesh loaded through N3DShape.ImportPLY, showing a progress window while
    ''' the file loads.
    ''' </summary>
    Public Class ImportPLY
        Inherits [Object]

        ''' <summary>
        ''' The progress form and its bar exist only between InitProgress and DisposeProgress;
        ''' Handle_onLoading writes to m_Prog during that span.
        ''' </summary>
        Dim m_Progress As Form
        Dim m_Prog As ProgressBar

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize("")
        End Sub

        Public Sub New(ByVal v_strFileName As String)
            Initialize(v_strFileName)
        End Sub

#End Region

        <Editor(GetType(FileNameEditorPLY), GetType(UITypeEditor))> _
        Public Property FileName() As String
            Get
                Return CType(Shape, N3DShape.ImportPLY).FileName
            End Get
            Set(ByVal value As String)
                ' The progress window opens before the load and DisposeProgress runs in Finally,
                ' so it closes even if loading throws.
                InitProgress()
                Try
                    ' Progress from this reload reaches the new bar only through a handler
                    ' attached to this shape, which happens only in Initialize.
                    CType(Shape, N3DShape.ImportPLY).FileName = value
                    Dim sngScale As Single = 4000 / Shape.BoundNative.Diagonal
                    Scale = New Point3D(sngScale, sngScale, sngScale)
                Finally
                    DisposeProgress()
                End Try
            End Set
        End Property

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property


        Private Sub Initialize(ByVal v_FileName As String)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                InitProgress()

                ' The shape is loaded and measured as a local first and only then stored in
                ' MyBase.Shape.
                Dim objPLY As New N3DShape.ImportPLY()
                ' The handler must be attached before FileName is set so that loading progress
                ' reaches the bar.
                AddHandler objPLY.onLoading, AddressOf Handle_onLoading
                objPLY.FileName = v_FileName

                ' A mesh with no vertices keeps the default box, and the unit scale then avoids
                ' dividing by that box's diagonal.
                If objPLY.BoundNative = BoundingBox.Default Then
                    Scale = New Point3D(1, 1, 1)
                Else
                    Dim sngScale As Single = 4000 / objPLY.BoundNative.Diagonal
                    Scale = New Point3D(sngScale, sngScale, sngScale)
                End If

                ' Stored through MyBase because the overriding Shape setter ignores assignments.
                MyBase.Shape = objPLY

                Name = "ImportPLY"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 64))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                ' The progress window is disposed before the undo lock is released.
                DisposeProgress()
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a 300 by 100 centered form whose bar fills the client area; the 0 to 1000 range
        ''' lets a percentage keep one decimal place of resolution.
        ''' </summary>
        Private Sub InitProgress()
            m_Progress = New Form()
            m_Progress.Size = New Size(300, 100)
            m_Progress.StartPosition = FormStartPosition.CenterScreen
            m_Prog = New ProgressBar()
            m_Progress.Controls.Add(m_Prog)
            m_Prog.Location = New Point(0, 0)
            m_Prog.Size = New Size(m_Progress.ClientSize.Width, m_Progress.ClientSize.Height)
            m_Prog.Maximum = 1000
            m_Prog.Minimum = 0
            m_Progress.Show()
        End Sub

        ''' <summary>
        ''' The Nothing checks let this run when no window was created, and clearing the fields lets
        ''' the next InitProgress start over.
        ''' </summary>
        Private Sub DisposeProgress()
            If Not m_Prog Is Nothing Then
                m_Prog.Dispose()
                m_Prog = Nothing
            End If

            If Not m_Progress Is Nothing Then
                m_Progress.Dispose()
                m_Progress = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Expects a percentage from 0 to 100; multiplying by 10 maps it onto the bar's 0 to 1000
        ''' range, so 37.5 becomes 375.
        ''' </summary>
        Private Sub Handle_onLoading(ByVal v_Percentage As Single)
            m_Prog.Value = CInt(v_Percentage * 10)
        End Sub

    End Class

    ''' <summary>
    ''' Scene object holding a NURBS plane primitive with editable detail and seed.
    ''' </summary>
    Public Class PlaneNurbs
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize(16)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            Initialize(v_Details)
        End Sub

        Private Sub Initialize(ByVal v_Details As Integer)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.Primitive.PlaneNurbs(v_Details)
                Name = "PlaneNurbs"

                Color = ColorF.BuildByColor(System.Drawing.Color.Coral)

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        ''' <summary>
        ''' Casts to the general N3DShape.Nurbs type rather than the plane primitive and uses its
        ''' Detail member.
        ''' </summary>
        Public Property Details() As Integer
            Get
                Return CType(Shape, N3DShape.Nurbs).Detail
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Nurbs).Detail = Value
            End Set
        End Property

        ''' <summary>
        ''' The seed is stored on the PlaneNurbs primitive itself.
        ''' </summary>
        Public Property Seed() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.PlaneNurbs).Seed
            End Get
            Set(ByVal value As Integer)
                CType(Shape, N3DShape.Primitive.PlaneNurbs).Seed = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Scene object holding a sphere primitive with an editable detail level.
    ''' </summary>
    Public Class Sphere
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize(16)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            Initialize(v_Details)
        End Sub

        ''' <summary>
        ''' Same undo bracket, naming and coloring as the other primitives.
        ''' </summary>
        Private Sub Initialize(ByVal v_Details As Integer)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.Primitive.Sphere(v_Details)
                Name = "Sphere"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(0, 255, 0))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        Public Property Details() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.Sphere).Details
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.Sphere).Details = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Scene object holding a SpherePerfect primitive; it takes no detail setting and exposes no
    ''' properties beyond the hidden Shape.
    ''' </summary>
    Public Class SpherePerfect
        Inherits [Object]

#Region "Constructors & Inintialization"

        Public Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.Primitive.SpherePerfect()
                ' The display name is "PerfectSphere", not the class name.
                Name = "PerfectSphere"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(128, 128, 64))
            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property


    End Class

    ''' <summary>
    ''' Scene object holding a torus with separate horizontal and vertical detail and two radii.
    ''' </summary>
    Public Class Torus
        Inherits [Object]

#Region "Constructors & Inintialization"
        ''' <summary>
        ''' Both radii start at 2000 whenever a constructor does not supply them.
        ''' </summary>
        Private Const cstStartDimension As Integer = 2000

        Public Sub New()
            Initialize(16, 16, cstStartDimension, cstStartDimension)
        End Sub

        ''' <summary>
        ''' One detail value is used for both the horizontal and the vertical direction.
        ''' </summary>
        Public Sub New(ByVal v_Details As Integer)
            Initialize(v_Details, v_Details, cstStartDimension, cstStartDimension)
        End Sub

        Public Sub New(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_RadiusInner As Single, ByVal v_RadiusSection As Single)
            Initialize(v_DetailsH, v_DetailsV, v_RadiusInner, v_RadiusSection)
        End Sub

        ''' <summary>
        ''' Passes both detail counts and both radii straight to the Torus primitive inside the undo
        ''' bracket.
        ''' </summary>
        Private Sub Initialize(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_RadiusInner As Single, ByVal v_RadiusSection As Single)
            Dim lngUndoLevel As Integer = g_UndoManager.LockPush()

            Try
                MyBase.Shape = New N3DShape.Primitive.Torus(v_DetailsH, v_DetailsV, v_RadiusInner, v_RadiusSection)
                Name = "Torus"

                Color = ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 64))

            Catch ex As Exception
                Throw New N3Dv1.N3DException.Exception(ex)
            Finally
                g_UndoManager.UnLockPush(lngUndoLevel)
            End Try
        End Sub

#End Region

        <Browsable(False)> _
        Public Overrides Property Shape() As BaseShape
            Get
                Return MyBase.Shape
            End Get
            Set(ByVal value As BaseShape)

            End Set
        End Property

        ''' <summary>
        ''' Each of the four torus properties forwards to the matching member of the Torus primitive
        ''' built in Initialize.
        ''' </summary>
        Public Property DetailsH() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.Torus).DetailsH
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.Torus).DetailsH = Value
            End Set
        End Property

        Public Property DetailsV() As Integer
            Get
                Return CType(Shape, N3DShape.Primitive.Torus).DetailsV
            End Get
            Set(ByVal Value As Integer)
                CType(Shape, N3DShape.Primitive.Torus).DetailsV = Value
            End Set
        End Property

        Public Property InnerRadius() As Single
            Get
                Return CType(Shape, N3DShape.Primitive.Torus).InnerRadius
            End Get
            Set(ByVal Value As Single)
                CType(Shape, N3DShape.Primitive.Torus).InnerRadius = Value
            End Set
        End Property

        Public Property SectionRadius() As Single
            Get
                Return CType(Shape, N3DShape.Primitive.Torus).SectionRadius
            End Get
            Set(ByVal Value As Single)
                CType(Shape, N3DShape.Primitive.Torus).SectionRadius = Value
            End Set
        End Property

    End Class

End Namespace
