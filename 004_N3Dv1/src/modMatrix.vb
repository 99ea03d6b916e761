' Provides an array-backed 3x3 matrix for 2D affine work on integer points. The array is allocated
' by Initialize, or by GetDefault, which calls it. The default structure value has no array, so
' the other methods need one of these to run first. Get_VertexMultiply applies the top two rows to
' a point taken as (x, y, 1).
Option Strict Off
Option Explicit On 
Imports System.Drawing

Module modMatrix

#Region "Matrix3"

    Public Structure Matrix3
        ''' <summary>
        ''' An array is a reference type, so copies of a Matrix3 share the same storage until
        ''' CrossProduct replaces the reference in one of them.
        ''' </summary>
        Public M3(,) As Single

        Public Sub Initialize()
            Me.M3 = New Single(2, 2) {}
        End Sub

        Public Shared Function GetDefault() As Matrix3
            Dim Ris As Matrix3
            Ris = New Matrix3
            Ris.Initialize()
            Return Ris
        End Function

        ''' <summary>
        ''' Computes the matrix product A * B into this instance, with cell (i, j) summing A(i, k) *
        ''' B(k, j). Working in a separate temporary lets A or B be this same matrix. The result
        ''' then replaces the array reference instead of copying values into the old array.
        ''' </summary>
        Public Sub CrossProduct(ByRef A As Matrix3, ByRef B As Matrix3)
            Dim MM As Matrix3 = GetDefault()
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    MM.M3(i, j) = 0
                    For k As Integer = 0 To 2
                        MM.M3(i, j) = MM.M3(i, j) + A.M3(i, k) * B.M3(k, j)
                    Next
                Next
            Next
            'Aggiorno
            M3 = MM.M3
        End Sub

        Public Sub Get_Identity()
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    If i = j Then
                        Me.M3(i, j) = 1
                    Else
                        Me.M3(i, j) = 0
                    End If
                Next
            Next
        End Sub

        Private Function Determinant() As Single
            Return _
                Me.M3(0, 0) * (Me.M3(1, 1) * Me.M3(2, 2) - Me.M3(2, 1) * Me.M3(1, 2)) _
            - Me.M3(0, 1) * (Me.M3(1, 0) * Me.M3(2, 2) - Me.M3(2, 0) * Me.M3(1, 2)) _
            + Me.M3(0, 2) * (Me.M3(1, 0) * Me.M3(2, 1) - Me.M3(2, 0) * Me.M3(1, 1))
        End Function

        ''' <summary>
        ''' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4. Example: the identity
        ''' maps (3, 4) to (3, 4).
        ''' </summary>
        Public Function Get_VertexMultiply(ByRef Vert As Point2D) As Point2D
            Dim Ris As Point2D
            Ris.X = CInt(Vert.X * Me.M3(0, 0) + Vert.Y * Me.M3(0, 1) + Me.M3(0, 2))
            Ris.Y = CInt(Vert.X * Me.M3(1, 0) + Vert.Y * Me.M3(1, 1) + Me.M3(1, 2))
            Return Ris
        End Function

    End Structure

#End Region '--------------------------

End Module
