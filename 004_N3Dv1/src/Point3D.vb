' Provides a single-precision 3D vector used both as a point and as a direction, with arithmetic
' operators, dot and cross products, normalization, reflection, distance and conversions between
' Cartesian and angular forms. It also includes square-to-disk and square-to-hemisphere sample
' mappings. Several routines build or use local frames and give correct coordinates only for unit,
' mutually perpendicular axes. Point3DConverter lets property grids edit a value as 'x; y; z'
' text, while ToString and Parse use a space-separated form. Point3Dw is a plain four-component
' holder with no operations of its own.
Option Explicit On 
Option Strict On

Imports System.Math

<System.ComponentModel.TypeConverterAttribute(GetType(Point3DConverter))> _
Public Structure Point3D
    Implements IParseable(Of Point3D)
    Implements IFormattable

    Public Shared ReadOnly MinValue As New Point3D(Single.MinValue, Single.MinValue, Single.MinValue)
    Public Shared ReadOnly MaxValue As New Point3D(Single.MaxValue, Single.MaxValue, Single.MaxValue)

    Private Const PiRadians As Double = 57.29577952#
    Private Const PiDegree As Double = 0.017453292#

    Public Sub New(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    <System.ComponentModel.DisplayName("X")> Public Property pX() As Single
        Get
            Return X
        End Get
        Set(ByVal value As Single)
            X = value
        End Set
    End Property
    <System.ComponentModel.DisplayName("Y")> Public Property pY() As Single
        Get
            Return Y
        End Get
        Set(ByVal value As Single)
            Y = value
        End Set
    End Property
    <System.ComponentModel.DisplayName("Z")> Public Property pZ() As Single
        Get
            Return Z
        End Get
        Set(ByVal value As Single)
            Z = value
        End Set
    End Property

    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Sub set_Values(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    ''' <summary>
    ''' Adds V and L and normalizes the sum, giving the unit vector halfway between two unit inputs;
    ''' the instance is not read. If V equals -L the sum is zero, and Normalize leaves it at Zero.
    ''' </summary>
    Public Function Get_HalfVector(ByRef V As Point3D, ByRef L As Point3D) As Point3D
        Dim RES As Point3D
        RES = V + L
        RES.Normalize()
        Return RES
    End Function

    Public Shared ReadOnly Zero As Point3D
    Public Shared ReadOnly One As New Point3D(1, 1, 1)

    ''' <summary>
    ''' Derives two angles from N: Acos of N.Y over N's length, scaled by PiRadians to degrees and
    ''' offset by 90; and the value CercaAngolo returns for (N.X, N.Z), also offset by 90 and made
    ''' non-negative. Both angles and sAngZ are multiplied by 100 and rounded to integers for
    ''' Matrix4.BuildByRotation. The result is that matrix applied to the unit X axis.
    ''' </summary>
    Public Shared Function Get_UVector(ByRef N As Point3D, Optional ByVal sAngZ As Single = 0.0F) As Point3D
        Dim Angolo As Single
        Dim vpol As Single

        Dim a As Single = CSng(System.Math.Acos(N.Y / System.Math.Sqrt(N.X * N.X + N.Y * N.Y + N.Z * N.Z)))
        Angolo = CSng(a * PiRadians)
        Angolo += 90.0F
        ' Example: N = (0, 1, 0) gives Acos(1) = 0, so Angolo becomes 90 and this limit is not
        ' hit.
        If Angolo > 360.0F Then Angolo = 360.0F - Angolo
        vpol = CercaAngolo(N.X, N.Z)
        vpol += 90.0F
        If vpol > 360.0F Then vpol = 360.0F - vpol
        vpol = CSng(Abs(vpol))

        Dim MatR As Matrix4 = Matrix4.BuildByRotation(CInt(Angolo * 100.0F), CInt(vpol * 100.0F), CInt(sAngZ * 100.0F))
        Dim V0 As New Point3D(1.0F, 0.0F, 0.0F)

        Dim V1 As Point3D = MatR.VertexMultiply(V0)
        Return V1
    End Function

    Public Function KaKu_R() As Single
        Dim h As Single = CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        Return h
    End Function

    ''' <summary>
    ''' Uses 0 when the vector lies on the Z axis, avoiding a zero divisor. Only X appears in the
    ''' numerator, so (1, 1, 0) and (1, -1, 0) pass the same value to ArcCos and get the same
    ''' result.
    ''' </summary>
    Public Function KaKu_Phi() As Single
        If Math.Sqrt(X * X + Y * Y) <> 0 Then
            Return CSng(ArcCos(X / Math.Sqrt(X * X + Y * Y)))
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' There is no zero check here, so a zero vector hands 0/0, which is NaN, to ArcCos.
    ''' </summary>
    Public Function KaKu_Teta() As Single
        Return CSng(ArcCos(Z / Math.Sqrt(X * X + Y * Y + Z * Z)))
    End Function

    ''' <summary>
    ''' yaw2 and pitch2 treat Y as up: yaw2 is the Atan2 angle in the XZ plane, and pitch2 is the
    ''' elevation above that plane. yaw and pitch below treat Z as up instead. All four return
    ''' radians.
    ''' </summary>
    Public Function yaw2() As Single
        Return CSng(Math.Atan2(Z, X))
    End Function
    Public Function pitch2() As Single
        Return CSng(Math.Atan2(Y, Math.Sqrt(X * X + Z * Z)))
    End Function

    Public Function yaw() As Single
        Return CSng(Math.Atan2(X, Y))
    End Function
    Public Function pitch() As Single
        Return CSng(Math.Atan2(Z, Math.Sqrt(X * X + Y * Y)))
    End Function

    ''' <summary>
    ''' sU comes from ArcSin(PNT.Y), then sV from X / cos(sU), clamped to [-1, 1] so rounding cannot
    ''' push ArcCos out of range. sV is mirrored to 2π minus sV when Z / cos(sU) is negative, so
    ''' both halves of the circle are covered. When cos(sU) is about zero, sV is set to 0. CosZ and
    ''' SinZ come from sU; CosY and SinY come from sV.
    ''' </summary>
    Public Shared Sub Cartesian_to_Polar(ByRef PNT As Point3D, ByRef CosY As Single, ByRef CosZ As Single, ByRef SinY As Single, ByRef SinZ As Single, Optional ByRef sU As Single = 0.0F, Optional ByRef sV As Single = 0.0F)
        sU = CSng(ArcSin(PNT.Y))
        If System.Math.Abs(System.Math.Cos(sU)) > 0.000000001F Then
            Dim temp As Single = PNT.X / CSng(System.Math.Cos(sU))
            If temp > 1.0F Then temp = 1.0F
            If temp < -1.0F Then temp = -1.0F
            sV = CSng(ArcCos(temp))
            If PNT.Z / Math.Cos(sU) < 0.0 Then
                sV = CSng(6.28318530717958 - sV)
            End If
        Else
            sV = 0.0F
        End If

        CosZ = CSng(System.Math.Cos(sU))
        SinZ = CSng(System.Math.Sin(sU))
        CosY = CSng(System.Math.Cos(sV))
        SinY = CSng(System.Math.Sin(sV))
    End Sub

    ''' <summary>
    ''' Uses the same layout as Cartesian_to_Polar, with Phi in the role of sU (elevation, Y = R sin
    ''' Phi) and theta in the role of sV around Y from +X. Example: R = 2, theta = 0, Phi = 0 gives
    ''' (2, 0, 0).
    ''' </summary>
    Public Shared Function Polar_To_Cartesian(ByVal R As Single, ByVal theta As Single, ByVal Phi As Single) As Point3D
        Dim L As Single
        L = R * CSng(Math.Cos(Phi))
        Dim N As New Point3D(L * CSng(Math.Cos(theta)), R * CSng(Math.Sin(Phi)), L * CSng(Math.Sin(theta)))
        Return N
    End Function

    ''' <summary>
    ''' Uses a Z-up layout instead, with cosTheta as Z. Sine and cosine are passed separately, and
    ''' nothing checks that they match.
    ''' </summary>
    Public Shared Function BuildBySphericalDirection(ByVal sinTheta As Single, ByVal cosTheta As Single, ByVal Phi As Single) As Point3D
        Return New Point3D(sinTheta * CSng(System.Math.Cos(Phi)), sinTheta * CSng(System.Math.Sin(Phi)), cosTheta)
    End Function
    ''' <summary>
    ''' Dot products with the three axes give local coordinates only when Xdir, Ydir and N are unit
    ''' and mutually perpendicular; LocalToWorld then reverses the mapping.
    ''' </summary>
    Public Shared Function WorldToLocal(ByRef V As Point3D, ByRef Xdir As Point3D, _
                                        ByRef Ydir As Point3D, ByRef N As Point3D) As Point3D
        Return New Point3D(V.DOT(Xdir), V.DOT(Ydir), V.DOT(N))
    End Function
    ''' <summary>
    ''' Rebuilds the world vector as V.X times Xdir plus V.Y times Ydir plus V.Z times N, written
    ''' out per component.
    ''' </summary>
    Public Shared Function LocalToWorld(ByRef V As Point3D, ByRef Xdir As Point3D, _
                                 ByRef Ydir As Point3D, ByRef N As Point3D) As Point3D

        Return New Point3D( _
            (Xdir.X * V.X) + (Ydir.X * V.Y) + (N.X * V.Z), _
            (Xdir.Y * V.X) + (Ydir.Y * V.Y) + (N.Y * V.Z), _
            (Xdir.Z * V.X) + (Ydir.Z * V.Y) + (N.Z * V.Z))
    End Function

    ''' <summary>
    ''' Shifts the unit-square inputs to [-1, 1], then splits the square by its diagonals and axes
    ''' into eight sectors, each giving a radius r, a start angle quadrant and a position theta
    ''' inside the sector. y_ret is cos(phi). The ByVal X and Y shadow the fields, so the instance
    ''' is neither read nor changed. Example: (1, 0.5) shifts to (1, 0), which selects r = 1; Y is
    ''' not positive, so quadrant = 7π/4 and theta = 1, giving theta = 2π below, and ArcCos receives
    ''' 0.
    ''' </summary>
    Public Sub GetHemisphereCoord(ByVal X As Single, ByVal Y As Single, ByRef x_ret As Single, ByRef y_ret As Single, ByRef z_ret As Single)
        X = 2.0F * X - 1.0F
        Y = 2.0F * Y - 1.0F

        Dim quadrant, r, phi, theta As Single

        If (Y > -X) Then
            If (Y < X) Then
                r = X
                If (Y > 0.0F) Then
                    quadrant = 0.0F
                    theta = Y
                Else
                    quadrant = CSng(7.0F * Math.PI / 4.0F)
                    theta = X + Y
                End If
            Else
                r = Y
                If (X > 0.0F) Then
                    quadrant = CSng(Math.PI / 4.0F)
                    theta = Y - X
                Else
                    quadrant = CSng(Math.PI / 2.0F)
                    theta = -X
                End If
            End If
        Else
            If (Y > X) Then
                r = -X
                If (Y > 0.0F) Then
                    quadrant = CSng(3.0F * Math.PI / 4.0F)
                    theta = -X - Y
                Else
                    quadrant = CSng(Math.PI)
                    theta = -Y
                End If
            Else
                r = -Y
                ' comparisons with zero below should really be with epsilon
                If (X > 0.0F) Then
                    quadrant = CSng(3.0F * Math.PI / 2.0F)
                    theta = X
                Else
                    If (Y <> 0.0F) Then
                        quadrant = CSng(5.0F * Math.PI / 4.0F)
                        theta = X - Y
                    Else
                        ' Only the exact centre (0, 0) reaches here; r would be 0 and divide theta
                        ' by zero below, so the pole (0, 1, 0) is returned directly.
                        x_ret = 0.0F
                        y_ret = 1.0F
                        z_ret = 0.0F
                        Return
                    End If
                End If     ' !( X > 0.0 )
            End If  ' x >= y
        End If

        phi = CSng(ArcCos(1.0F - r * r))
        theta = CSng(quadrant + (3.14159265358979 / 4.0F) * (theta / r))

        x_ret = CSng(Math.Sin(phi) * Math.Cos(theta))
        y_ret = CSng(Math.Cos(phi))
        z_ret = CSng(Math.Sin(phi) * Math.Sin(theta))
    End Sub

    ''' <summary>
    ''' n1 is -D·N, so D plus 2·n1·N removes D's normal component twice; this holds only for unit N,
    ''' and the result is normalized. Example: D = (1, -1, 0) and N = (0, 1, 0) give n1 = 1 and (1,
    ''' 1, 0), which normalizes to about (0.707, 0.707, 0).
    ''' </summary>
    Public Shared Function GetVectorReflected(ByRef D As Point3D, ByRef N As Point3D) As Point3D

        Dim n1 As Single = (-(D.X * N.X + D.Y * N.Y + D.Z * N.Z))
        Dim ret As New Point3D()
        ret.X = D.X + 2.0F * N.X * n1
        ret.Y = D.Y + 2.0F * N.Y * n1
        ret.Z = D.Z + 2.0F * N.Z * n1
        ret.Normalize()
        Return ret

    End Function

    ''' <summary>
    ''' Takes inputs already in [-1, 1], with no shift, and maps them concentrically onto a disk:
    ''' phi runs 0 to 8 in eighths of a turn before the scaling by π/4. The disk point goes into Y
    ''' and Z; with bHemisphere, X receives the square root of QuickMax(0, 1 - x² - y²). Everything
    ''' is scaled by sWide. Example: (0.5, 0) gives r = 0.5, phi = 0, disk (0.5, 0).
    ''' </summary>
    Public Shared Function GetSampleDisk(ByVal X As Single, ByVal Y As Single, ByVal bHemisphere As Boolean, Optional ByVal sWide As Single = 1.0F) As Point3D
        Dim r, phi As Single

        If (X > -Y) Then
            If (X > Y) Then
                r = X
                phi = Y / X
            Else
                r = Y
                phi = 2.0F - X / Y
            End If
        Else
            If (X < Y) Then
                r = -X
                phi = 4.0F + Y / X
            Else
                r = -Y
                ' comparisons with zero below should really be with epsilon
                If (Y <> 0.0F) Then
                    phi = 6.0F - X / Y
                Else
                    ' Only (0, 0) gets here; since r is 0, any phi yields the same point.
                    phi = 6.0F
                End If
            End If
        End If

        phi *= CSng(Math.PI / 4.0F)
        X = r * CSng(Math.Cos(phi))
        Y = r * CSng(Math.Sin(phi))
        If bHemisphere Then
            Dim Z As Single = CSng(Math.Sqrt(QuickMax(0.0F, 1.0F - X * X - Y * Y)))
            Return New Point3D(Z * sWide, X * sWide, Y * sWide)
        Else
            Return New Point3D(0.0F * sWide, X * sWide, Y * sWide)
        End If
    End Function

    Public Shared Function Distance(ByRef A As Point3D, ByRef B As Point3D) As Single
        Dim vi As Point3D
        vi.X = A.X - B.X
        vi.Y = A.Y - B.Y
        vi.Z = A.Z - B.Z
        Return CSng(Math.Sqrt(vi.X * vi.X + vi.Y * vi.Y + vi.Z * vi.Z))
    End Function
    Public Function Length() As Single
        Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
    End Function

    Public Shared Operator +(ByVal A As Point3D, ByVal B As Point3D) As Point3D
        Return New Point3D(A.X + B.X, A.Y + B.Y, A.Z + B.Z)
    End Operator
    ''' <summary>
    ''' Adding a scalar offsets every component by k.
    ''' </summary>
    Public Shared Operator +(ByVal A As Point3D, ByVal k As Single) As Point3D
        Return New Point3D(A.X + k, A.Y + k, A.Z + k)
    End Operator
    Public Shared Operator +(ByVal k As Single, ByVal A As Point3D) As Point3D
        Return New Point3D(A.X + k, A.Y + k, A.Z + k)
    End Operator

    Public Shared Operator -(ByVal A As Point3D, ByVal B As Point3D) As Point3D
        Return New Point3D(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
    End Operator
    Public Shared Operator -(ByVal A As Point3D) As Point3D
        Return New Point3D(-A.X, -A.Y, -A.Z)
    End Operator

    Public Shared Operator =(ByVal A As Point3D, ByVal B As Point3D) As Boolean
        If A.X <> B.X Then Return False
        If A.Y <> B.Y Then Return False
        If A.Z <> B.Z Then Return False
        Return True
    End Operator
    Public Shared Operator <>(ByVal A As Point3D, ByVal B As Point3D) As Boolean
        If A.X <> B.X Then Return True
        If A.Y <> B.Y Then Return True
        If A.Z <> B.Z Then Return True
        Return False
    End Operator

    Public Sub ScalarMultiply(ByVal k As Single)
        X *= k
        Y *= k
        Z *= k
    End Sub

    Public Sub Sum(ByRef V As Point3D)
        X += V.X
        Y += V.Y
        Z += V.Z
    End Sub

    Public Shared Function MidPoint(ByRef A As Point3D, ByRef B As Point3D) As Point3D
        Dim C As Point3D
        C.X = (A.X + B.X) * 0.5F
        C.Y = (A.Y + B.Y) * 0.5F
        C.Z = (A.Z + B.Z) * 0.5F
        Return C
    End Function

    ''' <summary>
    ''' Between two Point3D values, * is the cross product, so order matters: Multiply(a, b) equals
    ''' -Multiply(b, a). Example: (1, 0, 0) * (0, 1, 0) = (0, 0, 1).
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3D, ByVal v2 As Point3D) As Point3D
        Return Multiply(v1, v2)
    End Operator

    Public Shared Function Multiply(ByRef v1 As Point3D, ByRef v2 As Point3D) As Point3D
        Dim v3 As Point3D
        v3.X = (v1.Y * v2.Z) - (v1.Z * v2.Y)
        v3.Y = (v1.Z * v2.X) - (v1.X * v2.Z)
        v3.Z = (v1.X * v2.Y) - (v1.Y * v2.X)
        Return v3
    End Function

    Public Shared Operator *(ByVal v1 As Point3D, ByVal k As Single) As Point3D
        ' ret is a copy of the ByVal argument, so ScalarMultiply changes only the returned value.
        Dim ret As Point3D = v1
        ret.ScalarMultiply(k)
        Return ret
    End Operator
    Public Shared Operator *(ByVal k As Single, ByVal v1 As Point3D) As Point3D
        Dim ret As Point3D = v1
        ret.ScalarMultiply(k)
        Return ret
    End Operator
    ''' <summary>
    ''' v1 is ByVal, so the caller's vector is unchanged. Example: (1, 2, 3) times New Flip3D(True,
    ''' False, True) gives (-1, 2, -3).
    ''' </summary>
    Public Shared Operator *(ByVal v1 As Point3D, ByVal f As Flip3D) As Point3D
        If f.X = True Then v1.X = -v1.X
        If f.Y = True Then v1.Y = -v1.Y
        If f.Z = True Then v1.Z = -v1.Z
        Return v1
    End Operator
    Public Shared Operator *(ByVal f As Flip3D, ByVal v1 As Point3D) As Point3D
        If f.X = True Then v1.X = -v1.X
        If f.Y = True Then v1.Y = -v1.Y
        If f.Z = True Then v1.Z = -v1.Z
        Return v1
    End Operator

    Public Function DOT(ByRef v As Point3D) As Single
        Dim d2 As Single = v.X * X + v.Y * Y + v.Z * Z
        Return d2
    End Function

    Public Sub Invert()
        X = -X
        Y = -Y
        Z = -Z
    End Sub

    ''' <summary>
    ''' A zero vector is left as is instead of being divided by zero, so callers can get Zero back
    ''' where a unit vector is expected.
    ''' </summary>
    Public Sub Normalize()
        Dim nn As Single = CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        If nn <> 0.0F Then
            nn = 1.0F / nn
            X = X * nn
            Y = Y * nn
            Z = Z * nn
        End If
    End Sub

    '[Comment from the funtion in aqsis lib ( solveRE )...]
    '[Accepts a unit normal N and a vector A, returns the rotated vector]
    '[A' = XI * A.i + Yi * A.j + N * A.k where i, j & k are the normal axis for N]

    Public Function TransformAbout_OrthoNormalBasis(ByRef W As Point3D, ByRef A As Point3D) As Point3D
        ' W is ByRef, and the normalization below rewrites the caller's vector to unit length; A
        ' is only read, and the instance is unused.
        Dim U As Point3D
        Dim V As Point3D
        '[Make an ONB]
        W.Normalize()

        ' V is made perpendicular to W by zeroing W's smallest component and swapping and negating
        ' the other two, which keeps V away from zero length. U = V × W then completes the frame.
        ' Example: W = (0, 0, 1) gives V = (1, 0, 0) and U = (0, -1, 0).
        If (Math.Abs(W.X) < Math.Abs(W.Y) And Math.Abs(W.X) < Math.Abs(W.Z)) Then
            V.X = 0.0F : V.Y = W.Z : V.Z = -W.Y
        ElseIf (Math.Abs(W.Y) < Math.Abs(W.Z)) Then
            V.X = W.Z : V.Y = 0.0F : V.Z = -W.X
        Else
            V.X = W.Y : V.Y = -W.X : V.Z = 0.0F
        End If
        V.Normalize()
        U = Point3D.Multiply(V, W)

        '[Create the result from the three base vectors]
        Dim R As Point3D
        ' A's components weight U, V and W, so A = (0, 0, 1) always returns the normalized W.
        R.X = A.X * U.X + A.Y * V.X + A.Z * W.X
        R.Y = A.X * U.Y + A.Y * V.Y + A.Z * W.Y
        R.Z = A.X * U.Z + A.Y * V.Z + A.Z * W.Z

        Return R
    End Function

#Region "IParseable(Of Point3D) Members"

    ''' <summary>
    ''' The format argument is ignored; the output is three numbers formatted with the given
    ''' provider and separated by single spaces, which Parse reads back with the same provider.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider) & " " & Z.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString("", g_EngCultureInfo)
    End Function

    Public Overrides Function ToString() As String
        Return ToString("")
    End Function
    Public Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String
        Return ToString("", formatProvider)
    End Function

    ''' <summary>
    ''' Needs exactly three space-separated parts, each read by Single.Parse with the provider. A
    ''' wrong count or a bad number is rethrown as 'Point3D type mismatch' wrapping the cause.
    ''' Instance fields are not used.
    ''' </summary>
    Public Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Point3D Implements IParseable(Of Point3D).Parse
        Try
            Dim ss() As String
            Dim Xc, Yc, Zc As Single
            ss = Split(Value, " ")
            If ss.Length = 3 Then
                Xc = Single.Parse(ss(0), formatProvider)
                Yc = Single.Parse(ss(1), formatProvider)
                Zc = Single.Parse(ss(2), formatProvider)
                Return New Point3D(Xc, Yc, Zc)
            End If
            Throw New Exception
        Catch ex As Exception
            Throw New Exception("Point3D type mismatch", ex)
        End Try

    End Function

    Public Function Parse(ByVal Value As String) As Point3D
        Return Parse(Value, g_EngCultureInfo)
    End Function

#End Region
End Structure

Class Point3DConverter
    Inherits System.ComponentModel.ExpandableObjectConverter
    Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    ''' <summary>
    ''' CSng converts with the current culture, and the culture parameter is not consulted. Fewer
    ''' than three parts, or a bad number, becomes an ArgumentException with the sample format;
    ''' extra parts are ignored.
    ''' </summary>
    Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try
                Dim s As String = CType(value, String)
                Dim txtS() As String
                txtS = Split(s, ";")
                If IsNothing(txtS) = False Then
                    Dim newVal As New Point3D
                    If IsNothing(txtS(0)) = False Then newVal.X = CSng(txtS(0))
                    If IsNothing(txtS(1)) = False Then newVal.Y = CSng(txtS(1))
                    If IsNothing(txtS(2)) = False Then newVal.Z = CSng(txtS(2))
                    Return newVal
                End If
            Catch ex As Exception
                Throw New ArgumentException("Can not convert '" & value.ToString() & "' to type Point3D (es: 'x; y; z')")
            End Try
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Point3D Then
            Dim p As Point3D = CType(value, Point3D)
            ' CStr also uses the current culture, matching the CSng calls in ConvertFrom.
            Return CStr(p.X) & "; " + CStr(p.Y) & "; " + CStr(p.Z)
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function
    Public Overloads Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        If destinationType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function
End Class


''' <summary>
''' Four-component holder with only a constructor and a setter; none of Point3D's operators accept
''' it.
''' </summary>
Public Structure Point3Dw

#Region "Campi pubblici"
    Public X As Single
    Public Y As Single
    Public Z As Single
    Public W As Single
#End Region


    Private Const PiRadians As Double = 57.29577952#
    Private Const PiDegree As Double = 0.017453292#

    Public Sub New(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single, ByVal v_W As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
        W = v_W
    End Sub

    Public Sub set_Values(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single, ByVal v_W As Single)
        X = v_X
        Y = v_Y
        Z = v_Z
        W = v_W
    End Sub

End Structure
