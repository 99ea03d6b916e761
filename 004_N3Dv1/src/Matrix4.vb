' Defines a 4x4 single-precision matrix stored as sixteen named fields, indexed row then column,
' together with the operations the engine builds transforms from. The static builders start from a
' copy of the identity and overwrite a few cells for scale, translation, axis rotations or
' rotation about an arbitrary axis. The combined rotation builders chain these with the *
' operator, which calls Multiply. Points are treated as column vectors (x, y, z, 1): the vertex
' methods read the top three rows, with the fourth column as translation, and only
' VertexMultiplyW2D reads the bottom row. Inverse and Transpose_adjoint derive a new matrix from
' an existing one, and Inverse writes into the instance it is called on.
Option Strict Off
Option Explicit On 

Public Structure Matrix4

    ''' <summary>
    ''' The first digit is the row and the second the column. M4_03, M4_13 and M4_23 carry the
    ''' translation used by the vertex methods. Within this structure, row 3 is read only by
    ''' Multiply, Inverse and VertexMultiplyW2D.
    ''' </summary>
    Public M4_00, M4_01, M4_02, M4_03 As Single
    Public M4_10, M4_11, M4_12, M4_13 As Single
    Public M4_20, M4_21, M4_22, M4_23 As Single
    Public M4_30, M4_31, M4_32, M4_33 As Single

    ''' <summary>
    ''' This field is never assigned, so it holds the structure's default value: all sixteen cells
    ''' zero, not the identity. Multiply, Transpose_adjoint and other code use it as a blank
    ''' starting value.
    ''' </summary>
    Public Shared ReadOnly GetDefault As Matrix4
    ''' <summary>
    ''' Built through the Boolean constructor, so it is the identity. Builders copy it into a local,
    ''' and because Matrix4 is a value type each copy is independent of this shared field.
    ''' </summary>
    Public Shared ReadOnly GetIdentity As New Matrix4(True)

    ''' <summary>
    ''' Me.New() zeroes every field first. With True, Identity then sets the diagonal to 1; with
    ''' False, the matrix stays all zero.
    ''' </summary>
    Public Sub NEW(ByVal bIdentity As Boolean)
        Me.New()
        If bIdentity Then Identity()
    End Sub
    ''' <summary>
    ''' Matrix product A times B. When the result is applied to a point through VertexMultiply, it
    ''' acts as B first and then A, so operand order matters.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal A As Matrix4, ByVal B As Matrix4) As Matrix4
        Return Multiply(A, B)
    End Operator
    ''' <summary>
    ''' Each result cell (i, j) is the dot product of row i of A with column j of B. All sixteen
    ''' cells are written, so the zero start value never shows through. A and B arrive by value, so
    ''' the same matrix may be passed as both operands.
    ''' </summary>
    Public Overloads Shared Function Multiply(ByVal A As Matrix4, ByVal B As Matrix4) As Matrix4
        Dim Ris As Matrix4 = GetDefault

        Ris.M4_00 = A.M4_00 * B.M4_00 + A.M4_01 * B.M4_10 + A.M4_02 * B.M4_20 + A.M4_03 * B.M4_30
        Ris.M4_01 = A.M4_00 * B.M4_01 + A.M4_01 * B.M4_11 + A.M4_02 * B.M4_21 + A.M4_03 * B.M4_31
        Ris.M4_02 = A.M4_00 * B.M4_02 + A.M4_01 * B.M4_12 + A.M4_02 * B.M4_22 + A.M4_03 * B.M4_32
        Ris.M4_03 = A.M4_00 * B.M4_03 + A.M4_01 * B.M4_13 + A.M4_02 * B.M4_23 + A.M4_03 * B.M4_33

        Ris.M4_10 = A.M4_10 * B.M4_00 + A.M4_11 * B.M4_10 + A.M4_12 * B.M4_20 + A.M4_13 * B.M4_30
        Ris.M4_11 = A.M4_10 * B.M4_01 + A.M4_11 * B.M4_11 + A.M4_12 * B.M4_21 + A.M4_13 * B.M4_31
        Ris.M4_12 = A.M4_10 * B.M4_02 + A.M4_11 * B.M4_12 + A.M4_12 * B.M4_22 + A.M4_13 * B.M4_32
        Ris.M4_13 = A.M4_10 * B.M4_03 + A.M4_11 * B.M4_13 + A.M4_12 * B.M4_23 + A.M4_13 * B.M4_33

        Ris.M4_20 = A.M4_20 * B.M4_00 + A.M4_21 * B.M4_10 + A.M4_22 * B.M4_20 + A.M4_23 * B.M4_30
        Ris.M4_21 = A.M4_20 * B.M4_01 + A.M4_21 * B.M4_11 + A.M4_22 * B.M4_21 + A.M4_23 * B.M4_31
        Ris.M4_22 = A.M4_20 * B.M4_02 + A.M4_21 * B.M4_12 + A.M4_22 * B.M4_22 + A.M4_23 * B.M4_32
        Ris.M4_23 = A.M4_20 * B.M4_03 + A.M4_21 * B.M4_13 + A.M4_22 * B.M4_23 + A.M4_23 * B.M4_33

        Ris.M4_30 = A.M4_30 * B.M4_00 + A.M4_31 * B.M4_10 + A.M4_32 * B.M4_20 + A.M4_33 * B.M4_30
        Ris.M4_31 = A.M4_30 * B.M4_01 + A.M4_31 * B.M4_11 + A.M4_32 * B.M4_21 + A.M4_33 * B.M4_31
        Ris.M4_32 = A.M4_30 * B.M4_02 + A.M4_31 * B.M4_12 + A.M4_32 * B.M4_22 + A.M4_33 * B.M4_32
        Ris.M4_33 = A.M4_30 * B.M4_03 + A.M4_31 * B.M4_13 + A.M4_32 * B.M4_23 + A.M4_33 * B.M4_33

        Return Ris
    End Function
    ''' <summary>
    ''' Overwrites all sixteen cells, so any earlier content is discarded.
    ''' </summary>
    Public Sub Identity()
        Me.M4_00 = 1 : Me.M4_01 = 0 : Me.M4_02 = 0 : Me.M4_03 = 0
        Me.M4_10 = 0 : Me.M4_11 = 1 : Me.M4_12 = 0 : Me.M4_13 = 0
        Me.M4_20 = 0 : Me.M4_21 = 0 : Me.M4_22 = 1 : Me.M4_23 = 0
        Me.M4_30 = 0 : Me.M4_31 = 0 : Me.M4_32 = 0 : Me.M4_33 = 1
    End Sub
    ''' <summary>
    ''' Replaces this instance with the inverse of Mat, computed by cofactors. Mat arrives by value
    ''' and is read in full before any field of Me is written. Example: for a scale matrix with
    ''' diagonal 2, 4, 5, 1, the determinant is 40 and the first cofactor is 4*5*1 = 20, so M4_00
    ''' becomes 20 / 40 = 0.5.
    ''' </summary>
    Public Sub Inverse(ByVal Mat As Matrix4)
        Dim lTerm() As Single = New Single(11) {}
        Dim invOut() As Single = New Single(15) {}
        Dim MM() As Single = New Single(15) {}

        Dim D As Single

        ' Loads Mat transposed into a flat array, so MM(column * 4 + row) holds the cell at that
        ' row and column of Mat. Cofactors of the transpose give the adjugate directly in the
        ' order written back at the end.
        MM(0) = Mat.M4_00 : MM(4) = Mat.M4_01
        MM(8) = Mat.M4_02 : MM(12) = Mat.M4_03
        MM(1) = Mat.M4_10 : MM(5) = Mat.M4_11
        MM(9) = Mat.M4_12 : MM(13) = Mat.M4_13
        MM(2) = Mat.M4_20 : MM(6) = Mat.M4_21
        MM(10) = Mat.M4_22 : MM(14) = Mat.M4_23
        MM(3) = Mat.M4_30 : MM(7) = Mat.M4_31
        MM(11) = Mat.M4_32 : MM(15) = Mat.M4_33

        ' First pass: twelve products of pairs taken from the last two rows of the flat array feed
        ' the 2x2 minors. The first eight cofactors are built from them, each as the difference of
        ' two sums of three terms.
        lTerm(0) = MM(10) * MM(15)
        lTerm(1) = MM(11) * MM(14)
        lTerm(2) = MM(9) * MM(15)
        lTerm(3) = MM(11) * MM(13)
        lTerm(4) = MM(9) * MM(14)
        lTerm(5) = MM(10) * MM(13)
        lTerm(6) = MM(8) * MM(15)
        lTerm(7) = MM(11) * MM(12)
        lTerm(8) = MM(8) * MM(14)
        lTerm(9) = MM(10) * MM(12)
        lTerm(10) = MM(8) * MM(13)
        lTerm(11) = MM(9) * MM(12)

        invOut(0) = lTerm(0) * MM(5) + lTerm(3) * MM(6) + lTerm(4) * MM(7)
        invOut(0) = invOut(0) - (lTerm(1) * MM(5) + lTerm(2) * MM(6) + lTerm(5) * MM(7))
        invOut(1) = lTerm(1) * MM(4) + lTerm(6) * MM(6) + lTerm(9) * MM(7)
        invOut(1) = invOut(1) - (lTerm(0) * MM(4) + lTerm(7) * MM(6) + lTerm(8) * MM(7))
        invOut(2) = lTerm(2) * MM(4) + lTerm(7) * MM(5) + lTerm(10) * MM(7)
        invOut(2) = invOut(2) - (lTerm(3) * MM(4) + lTerm(6) * MM(5) + lTerm(11) * MM(7))
        invOut(3) = lTerm(5) * MM(4) + lTerm(8) * MM(5) + lTerm(11) * MM(6)
        invOut(3) = invOut(3) - (lTerm(4) * MM(4) + lTerm(9) * MM(5) + lTerm(10) * MM(6))
        invOut(4) = lTerm(1) * MM(1) + lTerm(2) * MM(2) + lTerm(5) * MM(3)
        invOut(4) = invOut(4) - (lTerm(0) * MM(1) + lTerm(3) * MM(2) + lTerm(4) * MM(3))
        invOut(5) = lTerm(0) * MM(0) + lTerm(7) * MM(2) + lTerm(8) * MM(3)
        invOut(5) = invOut(5) - (lTerm(1) * MM(0) + lTerm(6) * MM(2) + lTerm(9) * MM(3))
        invOut(6) = lTerm(3) * MM(0) + lTerm(6) * MM(1) + lTerm(11) * MM(3)
        invOut(6) = invOut(6) - (lTerm(2) * MM(0) + lTerm(7) * MM(1) + lTerm(10) * MM(3))
        invOut(7) = lTerm(4) * MM(0) + lTerm(9) * MM(1) + lTerm(10) * MM(2)
        invOut(7) = invOut(7) - (lTerm(5) * MM(0) + lTerm(8) * MM(1) + lTerm(11) * MM(2))

        ' The second pass reuses the same buffer with products from the first two rows of the flat
        ' array to build the remaining eight cofactors. The first-pass products are no longer
        ' needed by this point.
        lTerm(0) = MM(2) * MM(7)
        lTerm(1) = MM(3) * MM(6)
        lTerm(2) = MM(1) * MM(7)
        lTerm(3) = MM(3) * MM(5)
        lTerm(4) = MM(1) * MM(6)
        lTerm(5) = MM(2) * MM(5)
        lTerm(6) = MM(0) * MM(7)
        lTerm(7) = MM(3) * MM(4)
        lTerm(8) = MM(0) * MM(6)
        lTerm(9) = MM(2) * MM(4)
        lTerm(10) = MM(0) * MM(5)
        lTerm(11) = MM(1) * MM(4)

        invOut(8) = lTerm(0) * MM(13) + lTerm(3) * MM(14) + lTerm(4) * MM(15)
        invOut(8) = invOut(8) - (lTerm(1) * MM(13) + lTerm(2) * MM(14) + lTerm(5) * MM(15))
        invOut(9) = lTerm(1) * MM(12) + lTerm(6) * MM(14) + lTerm(9) * MM(15)
        invOut(9) = invOut(9) - (lTerm(0) * MM(12) + lTerm(7) * MM(14) + lTerm(8) * MM(15))
        invOut(10) = lTerm(2) * MM(12) + lTerm(7) * MM(13) + lTerm(10) * MM(15)
        invOut(10) = invOut(10) - (lTerm(3) * MM(12) + lTerm(6) * MM(13) + lTerm(11) * MM(15))
        invOut(11) = lTerm(5) * MM(12) + lTerm(8) * MM(13) + lTerm(11) * MM(14)
        invOut(11) = invOut(11) - (lTerm(4) * MM(12) + lTerm(9) * MM(13) + lTerm(10) * MM(14))
        invOut(12) = lTerm(2) * MM(10) + lTerm(5) * MM(11) + lTerm(1) * MM(9)
        invOut(12) = invOut(12) - (lTerm(4) * MM(11) + lTerm(0) * MM(9) + lTerm(3) * MM(10))
        invOut(13) = lTerm(8) * MM(11) + lTerm(0) * MM(8) + lTerm(7) * MM(10)
        invOut(13) = invOut(13) - (lTerm(6) * MM(10) + lTerm(9) * MM(11) + lTerm(1) * MM(8))
        invOut(14) = lTerm(6) * MM(9) + lTerm(11) * MM(11) + lTerm(3) * MM(8)
        invOut(14) = invOut(14) - (lTerm(10) * MM(11) + lTerm(2) * MM(8) + lTerm(7) * MM(9))
        invOut(15) = lTerm(10) * MM(10) + lTerm(4) * MM(8) + lTerm(9) * MM(9)
        invOut(15) = invOut(15) - (lTerm(8) * MM(9) + lTerm(11) * MM(10) + lTerm(5) * MM(8))

        ' Determinant by expansion along the first row of the flat array, reusing the first four
        ' cofactors.
        D = MM(0) * invOut(0) + MM(1) * invOut(1) + MM(2) * invOut(2) + MM(3) * invOut(3)

        ' When the determinant's magnitude is below 1e-7, Me is set to the identity instead of
        ' dividing, and no error is raised. This happens, for example, with the all-zero
        ' GetDefault matrix or with a scale that has a zero axis.
        If Math.Abs(D) < 0.0000001 Then Identity() : Exit Sub

        ' The reciprocal is taken once, and each of the sixteen cofactors is multiplied by it,
        ' giving adjugate divided by determinant.
        D = 1.0F / D

        For C As Integer = 0 To 15
            invOut(C) = invOut(C) * D
        Next

        ' invOut is in row-major order at this point, so it maps straight onto the fields.
        Me.M4_00 = invOut(0) : Me.M4_01 = invOut(1) : Me.M4_02 = invOut(2) : Me.M4_03 = invOut(3)
        Me.M4_10 = invOut(4) : Me.M4_11 = invOut(5) : Me.M4_12 = invOut(6) : Me.M4_13 = invOut(7)
        Me.M4_20 = invOut(8) : Me.M4_21 = invOut(9) : Me.M4_22 = invOut(10) : Me.M4_23 = invOut(11)
        Me.M4_30 = invOut(12) : Me.M4_31 = invOut(13) : Me.M4_32 = invOut(14) : Me.M4_33 = invOut(15)
    End Sub
    ''' <summary>
    ''' Transforms a point as the column vector (x, y, z, 1). The fourth column adds translation,
    ''' the bottom row is ignored, and no perspective division happens. Example: with
    ''' BuildByTranslate(1, 2, 3), the point (0, 0, 0) becomes (1, 2, 3).
    ''' </summary>
    Public Function VertexMultiply(ByVal Vert As Point3D) As Point3D
        Dim Ris As Point3D
        Ris.X = Vert.X * Me.M4_00 + Vert.Y * Me.M4_01 + Vert.Z * Me.M4_02 + Me.M4_03
        Ris.Y = Vert.X * Me.M4_10 + Vert.Y * Me.M4_11 + Vert.Z * Me.M4_12 + Me.M4_13
        Ris.Z = Vert.X * Me.M4_20 + Vert.Y * Me.M4_21 + Vert.Z * Me.M4_22 + Me.M4_23
        Return Ris
    End Function
    ''' <summary>
    ''' Uses rows 0 and 1 for X and Y and row 3 for W, which is returned through the ByRef argument.
    ''' Z is not computed, and the returned X and Y are not divided by W.
    ''' </summary>
    Public Function VertexMultiplyW2D(ByVal Vert As Point3D, ByRef W As Single) As PointF2D
        Dim Ris As PointF2D

        Ris.X = Vert.X * Me.M4_00 + Vert.Y * Me.M4_01 + Vert.Z * Me.M4_02 + Me.M4_03
        Ris.Y = Vert.X * Me.M4_10 + Vert.Y * Me.M4_11 + Vert.Z * Me.M4_12 + Me.M4_13
        W = Vert.X * Me.M4_30 + Vert.Y * Me.M4_31 + Vert.Z * Me.M4_32 + Me.M4_33

        Return Ris
    End Function
    ''' <summary>
    ''' Applies the same formula as VertexMultiply to the three points and writes the results into
    ''' Ret(0), Ret(1) and Ret(2), in that order. An array with fewer elements throws
    ''' IndexOutOfRangeException partway, after the earlier entries have already been written.
    ''' </summary>
    Friend Sub VertexMultiply_3Vertices(ByVal Vert1 As Point3D, ByVal Vert2 As Point3D, ByVal Vert3 As Point3D, ByRef Ret() As Point3D)
        'Moltiplicatore rapido su 3 vertici senza che sia visibile dall'esterno.
        'Mi serve sapere che il vettore deve essere almeno di 3 posizioni.

        Ret(0).X = Vert1.X * Me.M4_00 + Vert1.Y * Me.M4_01 + Vert1.Z * Me.M4_02 + Me.M4_03
        Ret(0).Y = Vert1.X * Me.M4_10 + Vert1.Y * Me.M4_11 + Vert1.Z * Me.M4_12 + Me.M4_13
        Ret(0).Z = Vert1.X * Me.M4_20 + Vert1.Y * Me.M4_21 + Vert1.Z * Me.M4_22 + Me.M4_23

        Ret(1).X = Vert2.X * Me.M4_00 + Vert2.Y * Me.M4_01 + Vert2.Z * Me.M4_02 + Me.M4_03
        Ret(1).Y = Vert2.X * Me.M4_10 + Vert2.Y * Me.M4_11 + Vert2.Z * Me.M4_12 + Me.M4_13
        Ret(1).Z = Vert2.X * Me.M4_20 + Vert2.Y * Me.M4_21 + Vert2.Z * Me.M4_22 + Me.M4_23

        Ret(2).X = Vert3.X * Me.M4_00 + Vert3.Y * Me.M4_01 + Vert3.Z * Me.M4_02 + Me.M4_03
        Ret(2).Y = Vert3.X * Me.M4_10 + Vert3.Y * Me.M4_11 + Vert3.Z * Me.M4_12 + Me.M4_13
        Ret(2).Z = Vert3.X * Me.M4_20 + Vert3.Y * Me.M4_21 + Vert3.Z * Me.M4_22 + Me.M4_23
    End Sub
    ''' <summary>
    ''' The scale factors go on the diagonal. A zero factor makes the matrix singular, and Inverse
    ''' then falls back to the identity.
    ''' </summary>
    Public Shared Function BuildByScale(ByVal sScaleX As Single, ByVal sScaleY As Single, ByVal sScaleZ As Single) As Matrix4
        Dim Ris As Matrix4 = GetIdentity
        Ris.M4_00 = sScaleX
        Ris.M4_11 = sScaleY
        Ris.M4_22 = sScaleZ
        Return Ris
    End Function
    ''' <summary>
    ''' The translation sits in the fourth column, which VertexMultiply adds after the 3x3 part.
    ''' </summary>
    Public Shared Function BuildByTranslate(ByVal sPosX As Single, ByVal sPosY As Single, ByVal sPosZ As Single) As Matrix4
        Dim Ris As Matrix4 = GetIdentity
        Ris.M4_03 = sPosX
        Ris.M4_13 = sPosY
        Ris.M4_23 = sPosZ
        Return Ris
    End Function
    ''' <summary>
    ''' Rotation about X; the integer angle is passed to N3DCos and N3DSin. With VertexMultiply, y'
    ''' = cos*y + sin*z and z' = -sin*y + cos*z. So for an angle where N3DSin gives 1 and N3DCos
    ''' gives 0, the point (0, 1, 0) goes to (0, 0, -1).
    ''' </summary>
    Public Shared Function BuildByXRotation(ByVal iAng As Integer) As Matrix4
        Dim Ris As Matrix4 = GetIdentity

        Dim SIN_, COS_ As Single
        COS_ = N3DCos(iAng)
        SIN_ = N3DSin(iAng)

        Ris.M4_11 = COS_
        Ris.M4_12 = SIN_
        Ris.M4_21 = -SIN_
        Ris.M4_22 = COS_

        Return Ris
    End Function
    ''' <summary>
    ''' Rotation about Y: x' = cos*x - sin*z and z' = sin*x + cos*z. For sin 1 and cos 0, the point
    ''' (1, 0, 0) goes to (0, 0, 1).
    ''' </summary>
    Public Shared Function BuildByYRotation(ByVal iAng As Integer) As Matrix4
        Dim Ris As Matrix4 = GetIdentity

        Dim SIN_, COS_ As Single
        COS_ = N3DCos(iAng)
        SIN_ = N3DSin(iAng)

        Ris.M4_00 = COS_
        Ris.M4_02 = -SIN_
        Ris.M4_20 = SIN_
        Ris.M4_22 = COS_

        Return Ris
    End Function
    ''' <summary>
    ''' Rotation about Z: x' = cos*x + sin*y and y' = -sin*x + cos*y. For sin 1 and cos 0, the point
    ''' (1, 0, 0) goes to (0, -1, 0).
    ''' </summary>
    Public Shared Function BuildByZRotation(ByVal iAng As Integer) As Matrix4
        Dim Ris As Matrix4 = GetIdentity

        Dim SIN_, COS_ As Single
        COS_ = N3DCos(iAng)
        SIN_ = N3DSin(iAng)

        Ris.M4_00 = COS_
        Ris.M4_01 = SIN_
        Ris.M4_10 = -SIN_
        Ris.M4_11 = COS_

        Return Ris
    End Function
    ''' <summary>
    ''' The product Y * X * Z acts on a point from right to left: the Z rotation first, then X, then
    ''' Y.
    ''' </summary>
    Public Shared Function BuildByRotation(ByVal iAngX As Integer, ByVal iAngY As Integer, ByVal iAngZ As Integer) As Matrix4
        Return BuildByYRotation(iAngY) * BuildByXRotation(iAngX) * BuildByZRotation(iAngZ)
    End Function
    ''' <summary>
    ''' The reverse nesting of BuildByRotation: the Y rotation acts first, then X, then Z.
    ''' </summary>
    Public Shared Function BuildByCameraRotation(ByVal iAngX As Integer, ByVal iAngY As Integer, ByVal iAngZ As Integer) As Matrix4
        Return BuildByZRotation(iAngZ) * BuildByXRotation(iAngX) * BuildByYRotation(iAngY)
    End Function
    ''' <summary>
    ''' The Y rotation acts first, then X; there is no Z term.
    ''' </summary>
    Public Shared Function BuildBySphericalRotation(ByVal iAngX As Integer, ByVal iAngY As Integer) As Matrix4
        Return BuildByXRotation(iAngX) * BuildByYRotation(iAngY)
    End Function
    ''' <summary>
    ''' Rotation by Phi radians about the axis PNT, using the axis-angle formula cos*I + sin*[axis]x
    ''' + (1 - cos)*axis*axisT. This is a pure rotation only for a unit-length axis, and the fourth
    ''' row and column stay as in the identity. Example: axis (0, 0, 1) with Phi = pi/2 gives M4_00
    ''' = 0, M4_01 = -1 and M4_10 = 1, so (1, 0, 0) goes to (0, 1, 0).
    ''' </summary>
    Public Shared Function BuildByVector(ByVal PNT As Point3D, ByVal Phi As Single) As Matrix4
        Dim Ris As Matrix4 = GetIdentity
        Dim C As Single = CSng(Math.Cos(Phi))
        Dim S As Single = CSng(Math.Sin(Phi))

        Dim X As Single, Y As Single, Z As Single
        X = PNT.X : Y = PNT.Y : Z = PNT.Z

        Ris.M4_00 = C + X * X * (1 - C) : Ris.M4_10 = Z * S + Y * X * (1 - C) : Ris.M4_20 = -Y * S + Z * X * (1 - C)
        Ris.M4_01 = -Z * S + X * Y * (1 - C) : Ris.M4_11 = C + Y * Y * (1 - C) : Ris.M4_21 = X * S + Z * Y * (1 - C)
        Ris.M4_02 = Y * S + X * Z * (1 - C) : Ris.M4_12 = -X * S + Y * Z * (1 - C) : Ris.M4_22 = C + Z * Z * (1 - C)

        Return Ris
    End Function
    ''' <summary>
    ''' Fills the upper-left 3x3 with the cofactors of A's upper-left 3x3, which is the transpose of
    ''' its adjugate. The fourth row and column, including M4_33, stay zero from GetDefault.
    ''' Example: a diagonal of 2, 4, 5 gives a result diagonal of 20, 10, 8.
    ''' </summary>
    Public Shared Function Transpose_adjoint(ByVal A As Matrix4) As Matrix4
        Dim Ris As Matrix4 = GetDefault

        With Ris
            .M4_00 = A.M4_11 * A.M4_22 - A.M4_12 * A.M4_21
            .M4_01 = A.M4_12 * A.M4_20 - A.M4_10 * A.M4_22
            .M4_02 = A.M4_10 * A.M4_21 - A.M4_11 * A.M4_20
            .M4_10 = A.M4_21 * A.M4_02 - A.M4_22 * A.M4_01
            .M4_11 = A.M4_22 * A.M4_00 - A.M4_20 * A.M4_02
            .M4_12 = A.M4_20 * A.M4_01 - A.M4_21 * A.M4_00
            .M4_20 = A.M4_01 * A.M4_12 - A.M4_02 * A.M4_11
            .M4_21 = A.M4_02 * A.M4_10 - A.M4_00 * A.M4_12
            .M4_22 = A.M4_00 * A.M4_11 - A.M4_01 * A.M4_10
        End With

        Return Ris

    End Function

End Structure
