' Represents a rotation quaternion with vector part X, Y, Z and scalar part W, and converts
' between it and matrices, axis-angle and Euler angles. Quaternions can be built from an axis and
' angle, from per-axis Euler half-angle quaternions combined with the Hamilton product, or from a
' matrix's trace. ConvertTo_Matrix produces a Matrix4 that Matrix4's vertex methods apply to
' column vectors. Several conversions assume unit length, which Normalize restores. The text form
' is four space-separated numbers, parsed the same way as Point2D.
Option Strict Off
Option Explicit On 
Imports System.Drawing

Public Structure Quaternion
    Implements System.IFormattable, IParseable(Of Quaternion)

    Public X, Y, Z, W As Single

    Public Sub New(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single, ByVal v_W As Single)
        Me.New()
        X = v_X : Y = v_Y : Z = v_Z : W = v_W
    End Sub
    Public Sub set_Values(ByVal v_X As Single, ByVal v_Y As Single, ByVal v_Z As Single, ByVal v_W As Single)
        X = v_X : Y = v_Y : Z = v_Z : W = v_W
    End Sub
    ''' <summary>
    ''' A zero-length quaternion is left unchanged rather than divided by zero. Otherwise each
    ''' component is multiplied by the reciprocal of the length, so (0, 0, 0, 2) becomes (0, 0, 0,
    ''' 1).
    ''' </summary>
    Public Sub Normalize() 'Normalizzazione del Quaternions
        Dim factor As Single = CSng(Math.Sqrt(X * X + Y * Y + Z * Z + W * W))
        If factor = 0.0F Then Exit Sub
        factor = 1 / factor
        X = X * factor : Y = Y * factor : Z = Z * factor : W = W * factor
    End Sub
    ''' <summary>
    ''' The rotation matrix for column vectors; the formula assumes unit length. Translation is zero
    ''' and M4_33 is 1. Example: (0, 0, 0, 1) gives the identity.
    ''' </summary>
    Public Function ConvertTo_Matrix() As Matrix4
        Dim Ris As Matrix4 = Matrix4.GetDefault
        Ris.M4_00 = 1 - 2 * (Y * Y + Z * Z) : Ris.M4_01 = 2 * (X * Y - Z * W) : Ris.M4_02 = 2 * (Z * X + Y * W) : Ris.M4_03 = 0
        Ris.M4_10 = 2 * (X * Y + Z * W) : Ris.M4_11 = 1 - 2 * (Z * Z + X * X) : Ris.M4_12 = 2 * (Y * Z - X * W) : Ris.M4_13 = 0
        Ris.M4_20 = 2 * (Z * X - Y * W) : Ris.M4_21 = 2 * (Y * Z + X * W) : Ris.M4_22 = 1 - 2 * (Y * Y + X * X) : Ris.M4_23 = 0
        Ris.M4_30 = 0 : Ris.M4_31 = 0 : Ris.M4_32 = 0 : Ris.M4_33 = 1
        Return Ris
    End Function
    Public Function Clone() As Quaternion
        Dim Ris As Quaternion = New Quaternion(X, Y, Z, W)
        Return Ris
    End Function
    ''' <summary>
    ''' Assumes a unit quaternion. The axis is the vector part divided by its length, and the angle
    ''' is 2*acos(W); Math.Acos returns NaN when W lies outside -1..1.
    ''' </summary>
    Public Sub ConvertTo_Axis(ByRef RadiansAngle As Single, ByRef AX As Single, ByRef AY As Single, ByRef AZ As Single)
        Dim sinHalfAngle As Single

        sinHalfAngle = CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        AX = X / sinHalfAngle : AY = Y / sinHalfAngle : AZ = Z / sinHalfAngle
        RadiansAngle = 2 * CSng(Math.Acos(W))
    End Sub
    ''' <summary>
    ''' Returns radians in the Point3D fields X, Y and Z. Example: the quaternion BuildByEuler makes
    ''' for AX = pi/2 alone, (0.7071, 0, 0, 0.7071), gives atan2(1, 0) = pi/2 for X and 0 for Y and
    ''' Z.
    ''' </summary>
    Public Function ToEuler() As Point3D ' Rotazione di Euler
        Dim W2 As Single = W * W
        Dim X2 As Single = X * X
        Dim Y2 As Single = Y * Y
        Dim Z2 As Single = Z * Z

        Dim Ris As Point3D = New Point3D( _
            CSng(Math.Atan2(2.0 * (Y * Z + X * W), -X2 - Y2 + Z2 + W2)), _
            CSng(Math.Asin(-2.0 * (X * Z - Y * W))), _
            CSng(Math.Atan2(2.0 * (X * Y + Z * W), X2 - Y2 - Z2 + W2)))
        Return Ris
    End Function
    ''' <summary>
    ''' Component-wise; neither this operator nor subtraction renormalizes its result.
    ''' </summary>
    Public Overloads Shared Operator +(ByVal A As Quaternion, ByVal B As Quaternion) As Quaternion
        Dim Ris As Quaternion = New Quaternion(A.X + B.X, A.Y + B.Y, A.Z + B.Z, A.W + B.W)
        Return Ris
    End Operator
    Public Overloads Shared Operator -(ByVal A As Quaternion, ByVal B As Quaternion) As Quaternion
        Dim Ris As Quaternion = New Quaternion(A.X - B.X, A.Y - B.Y, A.Z - B.Z, A.W - B.W)
        Return Ris
    End Operator
    ''' <summary>
    ''' Hamilton product, which is not commutative. Once turned into a matrix with ConvertTo_Matrix,
    ''' Q1 * Q2 rotates by Q2 first, then by Q1.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal Q1 As Quaternion, ByVal Q2 As Quaternion) As Quaternion
        Return Multiply(Q1, Q2)
    End Operator
    ''' <summary>
    ''' The ByRef parameters are only read; the operator passes copies. All four fields of Ris are
    ''' assigned, so no constructor call is needed.
    ''' </summary>
    Public Overloads Shared Function Multiply(ByRef Q1 As Quaternion, ByRef Q2 As Quaternion) As Quaternion
        Dim Ris As Quaternion
        Ris.W = Q1.W * Q2.W - Q1.X * Q2.X - Q1.Y * Q2.Y - Q1.Z * Q2.Z
        Ris.X = Q1.W * Q2.X + Q1.X * Q2.W + Q1.Y * Q2.Z - Q1.Z * Q2.Y
        Ris.Y = Q1.W * Q2.Y + Q1.Y * Q2.W + Q1.Z * Q2.X - Q1.X * Q2.Z
        Ris.Z = Q1.W * Q2.Z + Q1.Z * Q2.W + Q1.X * Q2.Y - Q1.Y * Q2.X
        Return Ris
    End Function
    ''' <summary>
    ''' The angle is in radians, and the result is unit length only if the axis (AX, AY, AZ) is. It
    ''' uses the half-angle: pi about (0, 0, 1) gives about (0, 0, 1, 0).
    ''' </summary>
    Public Shared Function BuildByAxis(ByVal RadiansAngle As Single, ByVal AX As Single, ByVal AY As Single, ByVal AZ As Single) As Quaternion
        Dim sinuseX2 As Single
        sinuseX2 = CSng(Math.Sin(RadiansAngle / 2))
        Dim Ris As Quaternion = New Quaternion(sinuseX2 * AX, sinuseX2 * AY, sinuseX2 * AZ, CSng(Math.Cos(RadiansAngle / 2)))
        Return Ris
    End Function
    ''' <summary>
    ''' Builds one half-angle quaternion per axis and combines them as qx * qy * qz, so the Z
    ''' rotation acts first, then Y, then X. The ByRef arguments are not modified.
    ''' </summary>
    Public Shared Function BuildByEuler(ByRef AX As Single, ByRef AY As Single, ByRef AZ As Single) As Quaternion
        Dim Ris As Quaternion
        Dim qx As Quaternion = New Quaternion(CSng(Math.Sin(AX / 2)), 0, 0, CSng(Math.Cos(AX / 2)))
        Dim qy As Quaternion = New Quaternion(0, CSng(Math.Sin(AY / 2)), 0, CSng(Math.Cos(AY / 2)))
        Dim qz As Quaternion = New Quaternion(0, 0, CSng(Math.Sin(AZ / 2)), CSng(Math.Cos(AZ / 2)))
        Ris = Multiply(qx, qy)
        Ris = Multiply(Ris, qz)
        Return Ris
    End Function
    ''' <summary>
    ''' Uses the trace M4_00 + M4_11 + M4_22 + M4_33, which must be positive: zero makes Wb zero,
    ''' and a negative value makes Math.Sqrt return NaN. Example: the identity has trace 4, so Ft =
    ''' 1 and Wb = 4, and its zero off-diagonal terms give (0, 0, 0, 1).
    ''' </summary>
    Public Shared Function BuildByMatrix(ByRef M As Matrix4) As Quaternion
        Dim Wb, Ft As Single
        Ft = 0.5F * CSng(Math.Sqrt(M.M4_00 + M.M4_11 + M.M4_22 + M.M4_33))
        Wb = 4 * Ft

        Dim Ris As Quaternion = New Quaternion((M.M4_21 - M.M4_12) / Wb, (M.M4_02 - M.M4_20) / Wb, (M.M4_10 - M.M4_01) / Wb, Ft)
        Return Ris
    End Function


#Region "Format"

    ''' <summary>
    ''' The format argument is ignored; only the provider is used.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider) & " " & Z.ToString(formatProvider) & " " & W.ToString(formatProvider)
    End Function

    Public Overloads Function ToString(ByVal format As String) As String
        Return Me.ToString("", g_EngCultureInfo)
    End Function

    Public Overloads Overrides Function ToString() As String
        Return Me.ToString("")
    End Function

    Public Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String
        Return Me.ToString("", formatProvider)
    End Function

    ''' <summary>
    ''' Requires exactly four tokens from a single-space split, and any failure is rethrown with the
    ''' original as InnerException. The instance's own fields are not read.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Quaternion Implements N3Dv1.IParseable(Of Quaternion).Parse
        Dim ro() As String

        Try
            ro = Split(Value, " ")

            If ro.Length = 4 Then
                Dim v_X As Single = Single.Parse(ro(0), formatProvider)
                Dim v_Y As Single = Single.Parse(ro(1), formatProvider)
                Dim v_Z As Single = Single.Parse(ro(2), formatProvider)
                Dim v_W As Single = Single.Parse(ro(3), formatProvider)

                Return New Quaternion(v_X, v_Y, v_Z, v_W)
            Else
                Throw New System.Exception
            End If

        Catch ex As Exception
            Throw New System.Exception("Quaternion type mismatch", ex)
        End Try
    End Function

    Public Overloads Function Parse(ByVal Value As String) As Quaternion
        Return Me.Parse(Value, g_EngCultureInfo)
    End Function

#End Region '---------------------

End Structure
