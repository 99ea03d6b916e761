Imports System.Drawing
Imports System.ComponentModel

#Region "PointF2DConverter"
''' <summary>
''' Lets a property grid edit Point2D as "x; y" text while still expanding it into its fields.
''' </summary>
Class Point2DConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, _
                    ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, _
            ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try
                Dim s As String = CStr(value)
                Dim stArr() As String
                Dim strName As String = ""

                ' Text form is "x; y". Parts past the second are ignored. Input without ';'
                ' fails at stArr(1) and surfaces as the ArgumentException below.
                stArr = Split(s, ";")

                If Not IsNothing(stArr) Then
                    Dim PData As Point2D
                    PData = New Point2D

                    ' X
                    If Not IsNothing(stArr(0)) Then
                        ' CInt rounds half to even, so "2.5" becomes 2 and "2.6" becomes 3. It
                        ' reads with the current culture, the same culture ConvertTo writes
                        ' with.
                        PData.X = CInt(stArr(0))
                    End If
                    ' Y
                    If Not IsNothing(stArr(1)) Then
                        PData.Y = CInt(stArr(1))
                    End If

                    Return PData

                End If

            Catch e As Exception
                Throw New ArgumentException("Can not convert '" & value.ToString & "' to type Point2D (es: 'x; y')")
            End Try
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
    ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, _
    ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Point2D Then
            Dim p As Point2D = CType(value, Point2D)
            ' Concatenation formats with the current culture, which ConvertFrom reads back.
            Return p.X & "; " & p.Y
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
      ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertTo(context, destinationType)
    End Function

End Class

''' <summary>
''' This structure holds a 2 Dimensional single precision point (X, Y)
''' </summary>
''' <remarks></remarks>
<TypeConverter(GetType(PointF2DConverter))> _
Public Structure PointF2D
    Implements IFormattable
    Implements IParseable(Of PointF2D)
    Dim X As Single          'X
    Dim Y As Single          'Y
    Public Sub New(ByVal v_X As Single, ByVal v_Y As Single)
        Me.New()
        Me.X = v_X
        Me.Y = v_Y
    End Sub

    ''' <summary>
    ''' pX and pY wrap the fields so the property grid shows them as editable properties named X
    ''' and Y.
    ''' </summary>
    <DisplayName("X")> Public Property pX() As Single
        Get
            Return Me.X
        End Get
        Set(ByVal value As Single)
            Me.X = value
        End Set
    End Property
    <DisplayName("Y")> Public Property pY() As Single
        Get
            Return Me.Y
        End Get
        Set(ByVal value As Single)
            Me.Y = value
        End Set
    End Property

    Public Function ToPoint2D() As Point2D
        Dim returnValue As New Point2D(X, Y)
        Return returnValue
    End Function

    Public Overloads Shared Operator =(ByVal A As PointF2D, ByVal B As PointF2D) As Boolean

        If A.X <> B.X Then
            Return False
        End If
        If A.Y <> B.Y Then
            Return False
        End If
        Return True

    End Operator

    Public Overloads Shared Operator <>(ByVal A As PointF2D, ByVal B As PointF2D) As Boolean

        If A.X <> B.X Then
            Return True
        End If
        If A.Y <> B.Y Then
            Return True
        End If
        Return False

    End Operator

    ''' <summary>
    ''' format is ignored. The output is X and Y separated by one space, the only shape Parse
    ''' accepts. This differs from the "x; y" text PointF2DConverter uses.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        ' Always en-US, so the text reads back the same on any machine culture.
        Return ToString("", g_EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return ToString("")
    End Function

    Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    Public Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As PointF2D Implements IParseable(Of PointF2D).Parse
        Try
            Dim st() As String

            st = Strings.Split(Value, " ")
            ' Double or leading spaces yield empty parts, so anything but exactly two parts is
            ' rejected.
            If st.Length = 2 Then
                Dim _X As Single
                Dim _Y As Single

                _X = Single.Parse(st(0), formatProvider)
                _Y = Single.Parse(st(1), formatProvider)

                Return New PointF2D(_X, _Y)
            Else
                ' Caught just below and rethrown, so every failure, including a wrong part
                ' count, surfaces with the same message.
                Throw New Exception
            End If

        Catch ex As Exception
            Throw New Exception("PointF2D type mismatch")
        End Try
    End Function
    Public Sub Parse(ByVal Value As String)
        Dim p As PointF2D = Me.Parse(Value, g_EngCultureInfo)
        Me.X = p.X
        Me.Y = p.Y
    End Sub
End Structure

Class PointF2DConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, _
                    ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, _
            ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try
                Dim s As String = CStr(value)
                Dim stArr() As String
                Dim strName As String = ""

                stArr = Split(s, ";")

                If Not IsNothing(stArr) Then
                    Dim PData As PointF2D
                    PData = New PointF2D

                    ' X
                    If Not IsNothing(stArr(0)) Then
                        ' CSng reads with the current culture. "1,5; 2" is 1.5 on a
                        ' comma-decimal culture.
                        PData.X = CSng(stArr(0))
                    End If
                    ' Y
                    If Not IsNothing(stArr(1)) Then
                        PData.Y = CSng(stArr(1))
                    End If

                    Return PData

                End If

            Catch e As Exception
                Throw New ArgumentException("Can not convert '" & value.ToString & "' to type PointF2D (es: 'x; y')")
            End Try
        End If

        Return MyBase.ConvertFrom(context, culture, value)
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
    ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, _
    ByVal destinationType As Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is PointF2D Then
            Dim p As PointF2D = CType(value, PointF2D)
            Return p.X & "; " & p.Y
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
    Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
      ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If

        Return MyBase.CanConvertTo(context, destinationType)
    End Function

End Class
#End Region

#Region "Instance Portion Hitted"

''' <summary>
''' this structure contains a couple of data: the distance from the ray origin 
''' and the pointer to the instance object
''' </summary>
''' <remarks></remarks>
Public Structure InstanceHitted

    'distance from the origin, z order and hitted instance
    Dim Distance As Single
    Dim ZOrder As Short
    Dim Instance As N3DInstance.BaseInstance

    Public Sub New(ByVal v_Distance As Single, ByVal v_ZOrder As Short, ByRef v_Instance As N3DInstance.BaseInstance)
        Me.New()
        Distance = v_Distance
        ZOrder = v_ZOrder
        Instance = v_Instance
    End Sub

End Structure

#End Region

''' <summary>
''' Structure <B>BoundingBox</B> defines a well orientated bounding box by assigning
''' 6 component of range: <B>XMin XMax YMin YMax ZMin & ZMax.</B>
''' </summary>
''' <remarks></remarks>
Public Structure BoundingBox
    ''' <summary>
    ''' Bounding Box begins here
    ''' </summary>
    ''' <remarks></remarks>
    Public XMax, YMax, ZMax, XMin, YMin, ZMin As Single
    ''' <summary>
    ''' Maximum value for a dimension
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstBBoxMaxDim As Single = 10000000

    ''' <summary>
    ''' Initialize a Bounding Box with default value
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal bGetDefault As Boolean)
        ' With bGetDefault False all six fields stay 0, so the box already contains the origin
        ' and AddPoint can only grow it around (0,0,0).
        Me.New()
        If bGetDefault Then
            Me.Initialize()
        End If
    End Sub
    ''' <summary>
    ''' Default holds the inverted state that Initialize sets.
    ''' </summary>
    Public Shared ReadOnly [Default] As New BoundingBox(True)

    ''' <summary>
    ''' Initialize Bounding Box to Default value
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialize()
        ' Starts inverted, with max at -1e7 and min at +1e7, so the first AddPoint sets both
        ' ends of every range. Example: after Initialize, AddPoint(2, 5, -1) gives XMin = XMax
        ' = 2, YMin = YMax = 5, ZMin = ZMax = -1.
        XMax = -cstBBoxMaxDim
        YMax = -cstBBoxMaxDim
        ZMax = -cstBBoxMaxDim
        XMin = cstBBoxMaxDim
        YMin = cstBBoxMaxDim
        ZMin = cstBBoxMaxDim
    End Sub

    ''' <summary>
    ''' Adds a point to ranges of the Bounding Box in order to maintain
    ''' all the points inside the box.
    ''' </summary>
    ''' <param name="X">X Coordinate of the point to add</param>
    ''' <param name="Y">Y Coordinate of the point to add</param>
    ''' <param name="Z">Z Coordinate of the point to add</param>
    ''' <remarks></remarks>
    Public Sub AddPoint(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)

        ' Max and min are tested separately, not as If/Else, so one point can move both ends
        ' of an axis on the first call after Initialize.
        If X > XMax Then XMax = X
        If X < XMin Then XMin = X
        If Y > YMax Then YMax = Y
        If Y < YMin Then YMin = Y
        If Z > ZMax Then ZMax = Z
        If Z < ZMin Then ZMin = Z

    End Sub

    ''' <summary>
    ''' Adds a point to ranges of the Bounding Box in order to maintain
    ''' all the points inside the box.
    ''' </summary>
    ''' <param name="P">Point to add</param>
    ''' <remarks></remarks>
    Public Sub AddPoint(ByVal P As Point3D)
        If P.X > XMax Then XMax = P.X
        If P.X < XMin Then XMin = P.X
        If P.Y > YMax Then YMax = P.Y
        If P.Y < YMin Then YMin = P.Y
        If P.Z > ZMax Then ZMax = P.Z
        If P.Z < ZMin Then ZMin = P.Z
    End Sub
    ''' <summary>
    ''' Increment range values with the specified scalar value
    ''' </summary>
    ''' <param name="Scalar">Increment</param>
    ''' <remarks></remarks>
    Public Sub Increment(ByVal Scalar As Single)
        ' A negative Scalar shrinks each range. Once it exceeds half an axis's extent, min
        ' passes max on that axis.
        XMax = XMax + Scalar
        XMin = XMin - Scalar
        YMax = YMax + Scalar
        YMin = YMin - Scalar
        ZMax = ZMax + Scalar
        ZMin = ZMin - Scalar
    End Sub

    ''' <summary>
    ''' Exact float comparison with no tolerance. A NaN field makes = return False and &lt;&gt;
    ''' return True.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal A As BoundingBox, ByVal B As BoundingBox) As Boolean

        If A.XMax <> B.XMax Then
            Return False
        End If
        If A.XMin <> B.XMin Then
            Return False
        End If
        If A.YMax <> B.YMax Then
            Return False
        End If
        If A.YMin <> B.YMin Then
            Return False
        End If
        If A.ZMax <> B.ZMax Then
            Return False
        End If
        If A.ZMin <> B.ZMin Then
            Return False
        End If
        Return True

    End Operator

    Public Overloads Shared Operator <>(ByVal A As BoundingBox, ByVal B As BoundingBox) As Boolean

        If A.XMax <> B.XMax Then
            Return True
        End If
        If A.XMin <> B.XMin Then
            Return True
        End If
        If A.YMax <> B.YMax Then
            Return True
        End If
        If A.YMin <> B.YMin Then
            Return True
        End If
        If A.ZMax <> B.ZMax Then
            Return True
        End If
        If A.ZMin <> B.ZMin Then
            Return True
        End If

        Return False

    End Operator


    ''' <summary>
    ''' Increment ranges of Bounding Box with a incremental percentage of its diagonal
    ''' </summary>
    ''' <param name="Percentage">The percentage of increment forming Bounding Box's diagonal</param>
    ''' <remarks></remarks>
    Public Sub IncrementPercentage(ByVal Percentage As Single)
        ' Percentage is a fraction of the diagonal, not a percent. With 0.005
        ' (cstBBoxIncrementTollerance) and a diagonal of 200, every face moves out by 1.
        Increment(Diagonal() * Percentage)
    End Sub

    ''' <summary>
    ''' Translate Bounding Box with an offset
    ''' </summary>
    ''' <param name="Offset">Offset to translate the bounding box</param>
    ''' <remarks></remarks>
    Public Sub Translate(ByVal Offset As Point3D)
        ' Min and max move together, so the extents and the diagonal are unchanged.
        XMax = XMax + Offset.X
        XMin = XMin + Offset.X
        YMax = YMax + Offset.Y
        YMin = YMin + Offset.Y
        ZMax = ZMax + Offset.Z
        ZMin = ZMin + Offset.Z
    End Sub

    ''' <summary>
    ''' Returns the diagonal of Bounding Box, which is the maximum dragable distance from xmin,ymin,zmin to xmax,ymax,zmax
    ''' </summary>
    ''' <returns>Returns the diagonal distance of bounding box.</returns>
    ''' <remarks></remarks>
    Public Function Diagonal() As Single
        ' Example: extents 3, 4 and 12 give a diagonal of 13.
        Dim CoordPoint As New Point3D(XMax - XMin, YMax - YMin, ZMax - ZMin)
        With CoordPoint
            Diagonal = .Length()
        End With
    End Function

    ''' <summary>
    ''' Test if a ray, with an origin of (ScreenX,ScreenY,0) and directed to z+, intersect 
    ''' a bounding box. At this stage the ray is defined only by x,y direction.
    ''' </summary>
    ''' <param name="InvDirX">Inverse of x direction </param>
    ''' <param name="InvDirY">Inverse of y direction </param>
    ''' <param name="InvDirZ">Inverse of z direction </param>
    ''' <returns>True if a ray intersect the bounding box</returns>
    ''' <remarks>for reference check Graphice Gem1 pg 390</remarks>
    Public Function RT_CheckAlignBox_Screen(ByVal InvDirX As Single, ByVal InvDirY As Single, ByVal InvDirZ As Single) As Boolean  'ref. Siggraph'84 Ray Tracing pg 390
        ' Same slab test with the ray origin at (0,0,0). The origin terms drop out, so box
        ' coordinates must already be relative to the ray origin.
        Dim T1 As Single, T2 As Single
        Dim TNear As Single = Single.MinValue
        Dim TFar As Single = Single.MaxValue

        'along x 
        If InvDirX = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (0 < XMin) Or (0 > XMax) Then Return False
        Else
            T1 = XMin * InvDirX
            T2 = XMax * InvDirX
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            If TFar < 0 Then Return False
        End If

        'along y 
        If InvDirY = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (0 < YMin) Or (0 > YMax) Then Return False
        Else
            T1 = YMin * InvDirY
            T2 = YMax * InvDirY
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            If TFar < 0 Then Return False
        End If

        'check along z range
        If InvDirZ = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (0 < ZMin) Or (0 > ZMax) Then Return False
        Else
            T1 = ZMin * InvDirZ
            T2 = ZMax * InvDirZ
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            If TFar < 0 Then Return False
        End If

        'ray hit BBox
        Return True

    End Function

    ''' <summary>
    ''' Test if a ray intersect a bounding box. This function is the most importands
    ''' because bounding boxes are used everywhere in rendering especially in ray tracing
    ''' and in the x,y view plane. A bounding box perform so many test, by the way it's implemented,
    ''' that most of the time RT would be slower testing against a bounding box then the entire 
    ''' primitive itself.
    ''' The main key of bounding box feature are:
    ''' <list type="bullet">
    ''' <item>Must be as smooth as possible</item>
    ''' <item>must be implemented directly on the type if possible</item>
    ''' </list>
    ''' </summary>
    ''' <param name="OX">X Origin point of ray</param>
    ''' <param name="OY">Y Origin point of ray</param>
    ''' <param name="OZ">Z Origin point of ray</param>
    ''' <param name="InvDirX">Inverse of x direction </param>
    ''' <param name="InvDirY">Inverse of y direction </param>
    ''' <param name="InvDirZ">Inverse of z direction </param>
    ''' <returns>True if a ray intersect the bounding box</returns>
    ''' <remarks>for reference check Graphice Gem1 pg 390</remarks>
    Public Function RT_CheckAlignBox(ByVal OX As Single, ByVal OY As Single, ByVal OZ As Single, ByVal InvDirX As Single, ByVal InvDirY As Single, ByVal InvDirZ As Single) As Boolean  'ref. Siggraph'84 Ray Tracing pg 390
        ' Slab test. Each axis clips the parameter interval [TNear, TFar] of the ray O + t·D
        ' to the part lying between that axis's two planes. The box is hit only if the
        ' interval is still non-empty after all three axes. Only hit or miss is reported, not
        ' the distance.
        Dim T1 As Single, T2 As Single
        ' Single.MinValue is the most negative Single, so the first axis that is not parallel
        ' always sets TNear. A ray starting inside the box ends with TNear negative and TFar
        ' positive, so it still counts as a hit.
        Dim TNear As Single = Single.MinValue
        Dim TFar As Single = Single.MaxValue

        'check along x range
        If InvDirX = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (OX < XMin) Or (OX > XMax) Then Return False
        Else
            ' A direction component of 0 must be passed as InvDir 0, not as infinity, because
            ' only the exact 0 takes the parallel branch above. Example: OX = 0, box X from 2
            ' to 6, InvDirX = 0.5 gives T1 = 1 and T2 = 3.
            T1 = (XMin - OX) * InvDirX
            T2 = (XMax - OX) * InvDirX
            ' A negative direction makes T1 the far plane, so the two values are taken in
            ' swapped roles.
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            ' TFar below 0 means the box lies wholly behind the origin, and only forward hits
            ' count.
            If TFar < 0 Then Return False
        End If

        'check along y range 
        If InvDirY = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (OY < YMin) Or (OY > YMax) Then Return False
        Else
            T1 = (YMin - OY) * InvDirY
            T2 = (YMax - OY) * InvDirY
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            If TFar < 0 Then Return False
        End If

        'check along z range
        If InvDirZ = 0.0 Then
            'ray is parallel if it's outside 3dbounding box
            If (OZ < ZMin) Or (OZ > ZMax) Then Return False
        Else
            T1 = (ZMin - OZ) * InvDirZ
            T2 = (ZMax - OZ) * InvDirZ
            If T1 > T2 Then
                If T2 > TNear Then TNear = T2
                If T1 < TFar Then TFar = T1
            Else
                If T1 > TNear Then TNear = T1
                If T2 < TFar Then TFar = T2
            End If
            If TNear > TFar Then Return False
            If TFar < 0 Then Return False
        End If

        'ray hit BBox
        Return True

    End Function


End Structure

''' <summary>
''' Structure <B>BoundingBox2D</B> defines a well orientated bounding box by assigning
''' 4 component of range: <B>XMin XMax YMin YMax.</B>
''' </summary>
''' <remarks></remarks>
Public Structure BoundingBox2D
    ''' <summary>
    ''' 2dBoundingBox data
    ''' </summary>
    ''' <remarks></remarks>
    Public XMax, YMax, XMin, YMin As Single
    ''' <summary>
    ''' Maximum value for a dimension
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstBBoxMaxDim As Single = 10000000

    ''' <summary>
    ''' Initialize a Bounding Box with default value
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal bGetDefault As Boolean)
        Me.New()
        If bGetDefault Then
            Me.Initialize()
        End If
    End Sub
    Public Shared ReadOnly [Default] As New BoundingBox2D(True)

    ''' <summary>
    ''' Initialize Bounding Box to Default value
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialize()
        ' Inverted start, so the first AddPoint sets both ends of each range.
        XMax = -cstBBoxMaxDim
        YMax = -cstBBoxMaxDim
        XMin = cstBBoxMaxDim
        YMin = cstBBoxMaxDim
    End Sub

    ''' <summary>
    ''' Adds a point to ranges of the Bounding Box in order to maintain
    ''' all the points inside the box.
    ''' </summary>
    ''' <param name="X">X Coordinate of the point to add</param>
    ''' <param name="Y">Y Coordinate of the point to add</param>
    ''' <remarks></remarks>
    Public Sub AddPoint(ByVal X As Single, ByVal Y As Single)

        If X > XMax Then XMax = X
        If X < XMin Then XMin = X
        If Y > YMax Then YMax = Y
        If Y < YMin Then YMin = Y

    End Sub

    ''' <summary>
    ''' Adds a point to ranges of the Bounding Box in order to maintain
    ''' all the points inside the box.
    ''' </summary>
    ''' <param name="P">Point to add</param>
    ''' <remarks></remarks>
    Public Sub AddPoint(ByRef P As Point2D)
        If P.X > XMax Then XMax = P.X
        If P.X < XMin Then XMin = P.X
        If P.Y > YMax Then YMax = P.Y
        If P.Y < YMin Then YMin = P.Y
    End Sub
    ''' <summary>
    ''' Increment range values with the specified scalar value
    ''' </summary>
    ''' <param name="Scalar">Increment</param>
    ''' <remarks></remarks>
    Public Sub Increment(ByVal Scalar As Single)
        XMax = XMax + Scalar
        XMin = XMin - Scalar
        YMax = YMax + Scalar
        YMin = YMin - Scalar
    End Sub

    ''' <summary>
    ''' Comparisons are strict, so boxes that only touch along an edge count as intersecting. A
    ''' box still in its Initialize state never meets a box inside ±1e7, since its XMin of 1e7
    ''' exceeds any such XMax.
    ''' </summary>
    Public Function CheckBoxIntersection(ByVal v_BBox As BoundingBox2D) As Boolean
        If XMin > v_BBox.XMax Then Return False
        If XMax < v_BBox.XMin Then Return False
        If YMin > v_BBox.YMax Then Return False
        If YMax < v_BBox.YMin Then Return False
        Return True
    End Function
End Structure

#Region "SHARED MODULE ROUTINE"
''' <summary>
''' Begin Shared Module Function Declaration
''' </summary>
''' <remarks>All the shared module function are declared here</remarks>
Friend Module modNow3D

    ''' <summary>
    ''' Number of maximum prespective beyond lost of precision.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstMaxPrespectiveNumber As Integer = 1000000000

    ''' <summary>
    ''' Max Positional value.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstMaxPosition As Single = 2000000000

    ''' <summary>
    ''' Represent a value that can be considered zero <B>cstLimitToZero = 0.000000001</B>
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstLimitToZero As Single = 0.000000001

    ''' <summary>
    ''' represent a value less than zero by <B>cstLessNearZero = -0.00000000000001</B>
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstLessNearZero As Single = -0.00000000000001

    ''' <summary>
    ''' More then One <B>cstMoreThenOne = +1</B>
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstMoreThenOne As Single = 1

    ''' <summary>
    ''' 1 Degree Resolution
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstAngRes As Integer = 100
    ''' <summary>
    ''' 360 Degree Resolution
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstAng360Res As Integer = 36000 '360 * 100 = cstAngRes * 360
    ''' <summary>
    ''' Glossy coefficient for Roughness resolution
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstGlossyCoeffRes As Integer = 100
    ''' <summary>
    ''' Solid angle Omega defined by 0 degree and a sampled phi-theta
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstGlossyOmegaRes As Integer = 10000

    ' Color Coefficient
    Public Const cstColorCoeff As Single = 0.003921568 '1/255  
    Public Const cstInv3 As Single = 0.3333333
    ''' <summary>
    ''' 1/65535, mapping a full 16-bit value to 1.
    ''' </summary>
    Public Const cstInvMaxUShort As Single = 0.000015259022


    ''' <summary>
    ''' Max ray lenght used as first distance value
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstRT_MaxLenght As Single = 100000000000000

    ''' <summary>
    ''' 1/360
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstInv360 As Single = 0.0027777778

    ''' <summary>
    ''' Index Of Refraction of Air
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstIOR_Air As Single = 1.0003

    ''' <summary>
    ''' Increment percentage to avoid slice on diagonal line
    ''' </summary>
    ''' <remarks></remarks>
    Public Const cstBBoxIncrementTollerance As Single = 0.005

    ''' <summary>
    ''' Array of precalculated values for glossy table
    ''' </summary>
    ''' <remarks></remarks>
    Public N3DGlossyTable(,) As Single
    ''' <summary>
    ''' Array of precalculated values of Cos
    ''' </summary>
    ''' <remarks></remarks>
    Public N3DCos() As Single
    ''' <summary>
    ''' Array of precalculated values of Sin
    ''' </summary>
    ''' <remarks></remarks>
    Public N3DSin() As Single

    Public CIE_X() As Single
    Public CIE_Y() As Single
    Public CIE_Z() As Single

    ''' <summary>
    ''' Default material
    ''' </summary>
    ''' <remarks></remarks>
    Public g_DefaultMaterial As N3DMaterial.Simple

    ''' <summary>
    ''' Shape used for hit test
    ''' </summary>
    ''' <remarks></remarks>
    Public g_ShapeHitTest As N3DShape.BaseShape

    ''' <summary>
    ''' Pen used in drawing some line
    ''' </summary>
    ''' <remarks></remarks>
    Public g_BlackPen As Pen = New Pen(Color.Black)

    ''' <summary>
    ''' Some preCalculated halton sequences
    ''' </summary>
    ''' <remarks></remarks>
    Public g_HaltonSamples(3000) As PointF2D


    ''' <summary>
    ''' Eng Culture Info Shared Variables
    ''' </summary>
    ''' <remarks></remarks>
    Public g_EngCultureInfo As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Hdri environment
    ''' </summary>
    ''' <remarks></remarks>
    Public g_HDRExp(255) As Single


    ''' <summary>
    ''' Null color
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly NullColorF As N3DColor.ColorF = N3DColor.ColorF.Null

    ''' <summary>
    ''' Two 32-bit Integers, the same layout as the Win32 POINT that gdi32 expects.
    ''' </summary>
    Public Structure PointAPI
        Dim X As Integer, Y As Integer
    End Structure

    ''' <summary>
    ''' Writes bytes copies of bFill starting at dest with no bounds check, so the caller must own
    ''' that many bytes.
    ''' </summary>
    Public Declare Function FillMemory Lib "kernel32" Alias "RtlFillMemory" (ByVal dest As IntPtr, ByVal bytes As Integer, ByVal bFill As Byte) As Integer
    Public Declare Function PolyPolygon Lib "gdi32" (ByVal hdc As IntPtr, ByVal lpPoint As IntPtr, ByVal INT As IntPtr, ByVal nCount As Integer) As Integer
    Public Declare Function BitBlt Lib "gdi32" (ByVal hdcDest As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Integer
    Public Declare Function StretchDIBits Lib "gdi32" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal DX As Integer, ByVal DY As Integer, _
ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal wSrcWidth As Integer, ByVal wSrcHeight As Integer, ByVal lpBits As IntPtr, ByVal lpBitsInfo As IntPtr, ByVal wUsage As Integer, ByVal dwRop As Integer) As Integer

    ''' <summary>
    ''' Main sub for initialitizing module
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialize()
        ' Static flag: later calls return at once, so the tables are built only once per process.
        Static bLoaded As Boolean = False
        If bLoaded Then Exit Sub
        bLoaded = True

        GetTable()

        g_ShapeHitTest = New N3DShape.Primitive.Sphere(32)
    End Sub
    ''' <summary>
    ''' Get & Calculate all the tables
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetTable()
        Dim Ang As Single, iLoop As Integer
        'resolution 100 count 36000
        ReDim N3DCos(cstAng360Res)
        ReDim N3DSin(cstAng360Res)
        For iLoop = 0 To cstAng360Res
            Ang = iLoop / cstAngRes
            N3DCos(iLoop) = Math.Cos(Radians(Ang))
            N3DSin(iLoop) = Math.Sin(Radians(Ang))
        Next

        ReDim N3DGlossyTable(cstGlossyCoeffRes, cstGlossyOmegaRes)
        For iLoop = 0 To cstGlossyCoeffRes
            For d As Integer = 0 To cstGlossyOmegaRes
                ' 4.5454… is 100/22, so p = 2^(0.22·iLoop − 6). iLoop 0 gives 1/64, 50 gives 32
                ' and 100 gives 65536.
                Dim p As Single = 2 ^ CSng((iLoop / CSng(cstGlossyCoeffRes) * 100.0F) / 4.545454545454546 - 6)
                ' Entry is (d/10000)^p with base in 0..1. d = 10000 is always 1, and d = 0 is
                ' always 0 since p is positive.
                N3DGlossyTable(iLoop, d) = (d / CSng(cstGlossyOmegaRes)) ^ p
            Next
        Next

        PrecalcHalton()
        g_DefaultMaterial = New N3DMaterial.Simple

        For iLoop = 0 To 255
            ' Index 136 gives 1, 128 gives 1/256 and 137 gives 2.
            g_HDRExp(iLoop) = 2 ^ (iLoop - 136)
        Next

    End Sub

    ''' <summary>
    ''' iIndex counts bytes from 1 (lowest). For iIndex 2 the mask is 65536 − 256 = &amp;HFF00 and
    ''' the divisor 256, so &amp;H1234 gives &amp;H12. Only 1 to 3 work: for 4 the mask 2^32 − 2^24
    ''' is beyond Integer and CInt throws.
    ''' </summary>
    Function getByteByInteger(ByVal iValue As Integer, ByVal iIndex As Integer) As Byte
        Dim returnValue As Byte
        returnValue = ((iValue And CInt(2 ^ (8 * iIndex) - 2 ^ (8 * (iIndex - 1)))) \ CInt(2 ^ (8 * (iIndex - 1))))
        Return returnValue
    End Function

    Private Sub PrecalcHalton()
        Dim iLoop As Integer
        ' Fills slots 0 to 2999 of the 3001. Sample 0 is (0,0) because Halton of 0 is 0.
        For iLoop = 0 To 2999
            g_HaltonSamples(iLoop).X = Halton(iLoop, 2, 0)
            g_HaltonSamples(iLoop).Y = Halton(iLoop, 3, 0)
        Next
    End Sub
    ''' <summary>
    ''' Generate a Halton sequece
    ''' </summary>
    ''' <param name="I"></param>
    ''' <param name="Base"></param>
    ''' <param name="offset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Halton(ByVal I As Integer, ByVal Base As Integer, ByVal offset As Integer) As Single
        Dim Result As Single, f As Single, invBase As Single
        Result = 0
        f = 1 / Base
        invBase = f
        ' offset shifts the whole sequence. If I + offset is zero or negative the loop never runs
        ' and 0 is returned.
        I = I + offset
        While (I > 0)
            Result = Result + (I Mod Base) * invBase
            I = Fix(I / Base)
            invBase = invBase * f

        End While
        Return Result
    End Function

    ''' <summary>
    ''' Get the Variance in a RTColor Array
    ''' </summary>
    ''' <param name="RTInput"></param>
    ''' <param name="RTSum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_VarianceArray(ByRef RTInput() As N3DColor.RTColor, ByRef RTSum As N3DColor.ColorF) As N3DColor.ColorF
        Dim RTTemp As N3DColor.ColorF, ColorResult As N3DColor.ColorF
        Dim d As Integer, val As Single
        'calculate mean value for the entire array
        Dim M As Single = 1 / (RTInput.Length - 1 + 1)

        'If flag is -1 than we use it to calculate sum.
        If RTSum.R = -1 Then
            For d = 0 To RTInput.Length - 1
                RTTemp += RTInput(d).ToColorF
            Next
        Else
            RTTemp = RTSum
        End If

        'value inverse for faster calculation
        If RTTemp.R > cstLimitToZero Then

            RTTemp.R = 1 / RTTemp.R 'faster than /
            'variance
            For d = 0 To RTInput.Length - 1
                ' Relative variance. Samples 1 and 3 sum to 4, normalise to 0.25 and 0.75 with
                ' mean 0.5, and give squared deviations of 0.0625 each, so the result is 0.125 ×
                ' 0.5 = 0.0625. Scaling every sample by one factor leaves it unchanged.
                val = RTInput(d).Color.R * RTTemp.R - M
                ColorResult.R = ColorResult.R + val * val
            Next
            ColorResult.R = ColorResult.R * M
        End If

        'value inverse for faster calculation
        If RTTemp.G > cstLimitToZero Then
            RTTemp.G = 1 / RTTemp.G 'faster than /
            'variance
            For d = 0 To RTInput.Length - 1
                val = RTInput(d).Color.G * RTTemp.G - M
                ColorResult.G = ColorResult.G + val * val
            Next
            ColorResult.G = ColorResult.G * M
        End If


        'value inverse for faster calculation()
        If RTTemp.B > cstLimitToZero Then
            RTTemp.B = 1 / RTTemp.B 'faster than /
            'variance
            For d = 0 To RTInput.Length - 1
                val = RTInput(d).Color.B * RTTemp.B - M
                ColorResult.B = ColorResult.B + val * val
            Next
            ColorResult.B = ColorResult.B * M
        End If

        Return ColorResult

    End Function
    ''' <summary>
    '''  Get the Variance in a RTColor Array
    ''' </summary>
    ''' <param name="RTInput"></param>
    ''' <param name="RTSum"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Get_VarianceArrayDepth(ByRef RTInput() As N3DColor.RTColor, ByRef RTSum As N3DColor.RTColor) As N3DColor.RTColor
        Dim RTTemp As N3DColor.RTColor, ColorResult As N3DColor.RTColor, d As Integer, val As Single

        'calculate mean value for the entire array
        Dim M As Single = 1 / (RTInput.Length - 1 + 1)


        'If flag is -1 than we use it to calculate sum.
        If RTSum.Depth = -1 Then
            For d = 0 To RTInput.Length - 1
                RTTemp.Depth = RTTemp.Depth + RTInput(d).Depth
            Next
        Else
            RTTemp = RTSum
        End If

        'value inverse for faster calculation
        If RTTemp.Depth > cstLimitToZero Then
            RTTemp.Depth = 1 / RTTemp.Depth 'faster than /
            'variance
            For d = 0 To RTInput.Length - 1
                val = RTInput(d).Depth * RTTemp.Depth - M
                ColorResult.Depth = ColorResult.Depth + val * val
            Next
            ColorResult.Depth = ColorResult.Depth * M
        End If
        Return ColorResult

    End Function

    ''' <summary>
    ''' Retuns if a number is a 2 reminder number
    ''' </summary>
    ''' <param name="sValue">Value to check</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Public Function Pair(ByVal sValue As Single) As Boolean
        ' For non-negative values: 4 gives 2 ≤ 2, True; 3 gives 1.5 ≤ 1, False; 2.5 gives 1.25 ≤
        ' 1, False.
        Return (sValue * 0.5F <= Fix(sValue * 0.5F))
    End Function

    ''' <summary>
    ''' If adaptive sampling is used inisde RT, then number of sample is bigger
    ''' towords the first ray.
    ''' </summary>
    ''' <param name="MaxDepth">Maximum Depth</param>
    ''' <param name="NumSamples">Number of Samples for each bounce</param>
    ''' <param name="QualityFactor">Factor used to decrease number of samples each bounce</param>
    ''' <param name="arBounceQuality">array of int representig number of samples decresing for each bounce.</param>
    ''' <remarks></remarks>
    Public Sub Get_BounceQuality(ByVal MaxDepth As Integer, ByVal NumSamples As Single, ByVal QualityFactor As Single, ByRef arBounceQuality() As Integer)
        ' Entries run from 1 to MaxDepth, and index 0 stays 0.
        ReDim arBounceQuality(MaxDepth)

        Dim d As Integer, Result As Single
        Result = NumSamples
        For d = 1 To MaxDepth
            ' Example: NumSamples 16, factor 0.5, MaxDepth 6 gives 16, 8, 4, 2, 1, 1. The 0.5
            ' rounds to 0 under CInt and is raised to the floor of 1.
            If CInt(Result) > 0 Then
                arBounceQuality(d) = CInt(Result)
            Else
                arBounceQuality(d) = 1
            End If
            Result = Result * QualityFactor
        Next
    End Sub

    ''' <summary>
    ''' Given an instance this function return a mesh primitive either by direct cast
    ''' or by get shape from path primitive or nurbs
    ''' </summary>
    ''' <param name="objInstance"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function get_MeshShape(ByVal objInstance As N3DInstance.BaseInstance) As N3DShape.Mesh
        ' A Nothing objInstance throws NullReferenceException here. Path and Nurbs qualify only
        ' when their derived shape is a Mesh, and any other shape returns Nothing.
        If TypeOf objInstance.Shape Is N3DShape.Mesh Then
            Return CType(objInstance.Shape, N3DShape.Mesh)
        ElseIf TypeOf objInstance.Shape Is N3DShape.Path AndAlso TypeOf CType(objInstance.Shape, N3DShape.Path).ShapeScanLine Is N3DShape.Mesh Then
            Return CType(CType(objInstance.Shape, N3DShape.Path).ShapeScanLine, N3DShape.Mesh)
        ElseIf TypeOf objInstance.Shape Is N3DShape.Nurbs AndAlso TypeOf CType(objInstance.Shape, N3DShape.Nurbs).Mesh Is N3DShape.Mesh Then
            Return CType(CType(objInstance.Shape, N3DShape.Nurbs).Mesh, N3DShape.Mesh)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Walks the base-type chain, so this is True if the type or any ancestor has exactly that
    ''' FullName. Interfaces are not checked.
    ''' </summary>
    Public Function CheckNameSpace(ByVal typeObj As Type, ByVal strType As String) As Boolean
        If typeObj IsNot Nothing Then
            If typeObj.FullName = strType Then
                Return True
            Else
                Return CheckNameSpace(typeObj.BaseType, strType)
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Wraps by one unit only: -0.25 gives 0.75 and 1.25 gives 0.25, but 2.5 gives 1.5. 0 and 1 are
    ''' returned unchanged.
    ''' </summary>
    Function FindUV(ByVal A As Single) As Single
        If A < 0 Then
            Return 1.0F + A
        End If

        If A > 1 Then
            Return A - 1.0F
        End If

        Return A
    End Function


    Public Structure tpSortPolygons
        Dim iInstance As N3DInstance.BaseInstance
        Dim iPolygon As Integer
    End Structure

End Module
#End Region
