''' <summary>
''' Explicit values 0 to 3 keep the levels ordered, so they can be compared numerically.
''' </summary>
Public Enum ThreeStates
    Low = 0
    Medium = 1
    High = 2
    SuperHigh = 3
End Enum


#Region "no generics"

''' <summary>
''' Each vertex carries its own colour and depth, so both can be interpolated across the
''' triangle.
''' </summary>
Public Structure Gouraud2DTriangle
    Dim V1X, V1Y As Integer
    Dim V2X, V2Y As Integer
    Dim V3X, V3Y As Integer
    Dim C1, C2, C3 As Integer
    Dim Z1, Z2, Z3 As Single
End Structure


''' <summary>
''' To be used when using generic classes and structures for cast each instance to the ancestor class
''' </summary>
''' <remarks></remarks>
Public Interface IParseable(Of T)
    Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As T
End Interface

#End Region
