' Shared numeric helpers for the editing code: degree/radian conversion, clamping, angle and
' inverse-trig routines, truncated remainders, byte conversion, and small min/max and power
' shortcuts. Each function is stateless and reads only its arguments and the constants declared at
' the top, so the functions can be called in any order.
Imports System.Math
Module modCommons
    Public Const Pi As Double = 3.14159265358979
    ''' <summary>
    ''' Radians times PiRadians gives degrees, and degrees times PiDegree gives radians.
    ''' </summary>
    Private Const PiRadians As Double = 57.29577952 '180/Pi
    Private Const PiDegree As Double = 0.017453292 'Pi/180
    ''' <summary>
    ''' Approximates Pi / 2; ArcCos adds it to the arctangent.
    ''' </summary>
    Public Const cstAtn1 As Single = 1.570796
    Public Const cstDivideHalf As Single = 0.5
    Public Const cstMaxAngle As Integer = 360
    'conversion degree <-> radians
    Public Function Degree(ByVal Radians As Single) As Single
        Return Radians * PiRadians
    End Function
    Public Function Degree(ByVal Radians As Double) As Double
        Return Radians * PiRadians
    End Function
    Public Function Radians(ByVal Degree As Single) As Single
        Return Degree * PiDegree
    End Function
    Public Function Radians(ByVal Degree As Double) As Double
        Return Degree * PiDegree
    End Function
    ''' <summary>
    ''' Limits the magnitude but keeps the sign: Value 7 with Range 5 gives 5, -7 gives -5, and 3
    ''' stays 3.
    ''' </summary>
    Public Function NumberInRange(ByVal Value As Double, ByVal Range As Double) As Double
        If Abs(Value) > Range Then
            Return Sign(Value) * Range
        End If
        Return Value
    End Function
    Public Function NumberInRange(ByVal Value As Single, ByVal Range As Single) As Single
        If Abs(Value) > Range Then
            Return Sign(Value) * Range
        End If
        Return Value
    End Function
    Public Function NumberInRange(ByVal Value As Integer, ByVal Range As Integer) As Integer
        If Abs(Value) > Range Then
            Return Sign(Value) * Range
        End If
        Return Value
    End Function
    ''' <summary>
    ''' The upper bound is tested first, so if sMin exceeds sMax, a value above sMax returns sMax.
    ''' </summary>
    Public Function Clamp(ByVal A As Single, ByVal sMin As Single, ByVal sMax As Single) As Single
        If A > sMax Then
            Return sMax
        End If
        If A < sMin Then
            Return sMin
        End If
        Return A
    End Function
    Public Function Clamp(ByVal A As Integer, ByVal sMin As Integer, ByVal sMax As Integer) As Integer
        If A > sMax Then
            Return sMax
        End If
        If A < sMin Then
            Return sMin
        End If
        Return A
    End Function
    ''' <summary>
    ''' Clamps rather than wraps: 400 becomes 360 and -10 becomes 0.
    ''' </summary>
    Public Function AngleInRange(ByVal Value As Double) As Double
        If Value > cstMaxAngle Then
            Return cstMaxAngle
        ElseIf Value < 0 Then
            Return 0
        End If
        Return Value
    End Function
    Public Function AngleInRange(ByVal Value As Single) As Single
        If Value > cstMaxAngle Then
            Return cstMaxAngle
        ElseIf Value < 0 Then
            Return 0
        End If
        Return Value
    End Function

    ''' <summary>
    ''' Returns the direction of (X, Y) in degrees, from 0 up to 360: (1, -1) gives -45 + 360 = 315
    ''' and (-1, -1) gives 45 + 180 = 225. When X = 0, the ±90 comes from the sign of Y, so (0, -1)
    ''' gives 270 and (0, 0) gives 0.
    ''' </summary>
    Public Function CercaAngolo(ByVal X As Single, ByVal Y As Single) As Single
        Dim Angle As Single
        If X <> 0 Then
            Angle = Atan(Y / X) * PiRadians
        Else
            Angle = Sign(Y) * 90
        End If
        If X < 0 Then
            Angle = Angle + 180
        ElseIf Y < 0 Then
            Angle = Angle + 360
        End If
        Return Angle
    End Function
    ''' <summary>
    ''' Takes a cosine value, not an angle, and returns radians as Pi/2 - atan(x / √(1 - x²)): x =
    ''' 0.5 gives -Pi/6 + Pi/2 = Pi/3. Inputs with |x| ≥ 1 skip the square root.
    ''' </summary>
    Public Function ArcCos(ByVal Degree As Double) As Double
        Dim S As Double = -Degree * Degree + 1
        Dim Atn As Double
        If S <= 0 Then
            If Degree > 0 Then Return 0

            'Se S=0 e Degree>0 restituisce 0
            'Se S=0 e Degree<0 restituisce Pi
            Return Pi
        End If

        Atn = Math.Atan(-Degree / Math.Sqrt(S)) + cstAtn1
        Return Atn
    End Function

    ''' <summary>
    ''' Takes a sine value and returns radians, shifting negative results by 2·Pi into [0, 2·Pi): x
    ''' = -0.5 gives -Pi/6 + 2·Pi = 11·Pi/6. When |x| ≥ 1, positive x returns Pi/2 and the rest
    ''' return 3·Pi/2.
    ''' </summary>
    Public Function ArcSin(ByVal Degree As Double) As Double
        Dim S As Double = -Degree * Degree + 1
        Dim Atn As Double
        If S <= 0 Then
            If Degree > 0 Then
                Return Pi / 2
            Else
                Return Pi + Pi / 2
            End If
        End If
        Atn = Math.Atan(Degree / Math.Sqrt(S))
        If Atn < 0 Then
            Atn = Atn + (Pi * 2)
        End If
        Return Atn
    End Function
    '------------------------------------------------------------------------------------------
    '------------------------------------------------------------------------------------------
    'Aritmetics ROUTINE INLINE
    Public Function ModSingle(ByVal A As Single, ByVal B As Integer) As Single
        ' Remainder with the quotient truncated toward zero, then rounded to a whole number by
        ' CInt.
        Return CInt(A - B * Fix(A / B))
    End Function
    Public Function ModSingle2(ByVal A As Single, ByVal B As Integer) As Single
        ' Keeps the sign of A: 370 gives 10 and -370 gives -10, so callers that need [0, B) add B
        ' to negative results.
        Return A - B * Fix(A / B)
    End Function
    Public Function ModSingleInt(ByVal A As Single, ByVal B As Integer) As Integer
        ' Same remainder, converted to Integer on return, which rounds any fraction.
        Return A - B * Fix(A / B)
    End Function
    Public Function QuickMin(ByVal A As Single, ByVal B As Single) As Single
        Return If(A < B, A, B)
    End Function
    Public Function QuickMax(ByVal A As Single, ByVal B As Single) As Single
        Return If(A > B, A, B)
    End Function
    ''' <summary>
    ''' Maps [0, 1) to a byte with rounding: 0.5 gives 127.5, which CByte rounds to even, 128.
    ''' Values of 1 and above give 255, and negatives give 0.
    ''' </summary>
    Public Function ByteInRangeOneUnit(ByVal Value As Single) As Byte
        Select Case Value
            Case Is >= 1.0F
                Return 255
            Case Is < 0
                Return 0
        End Select
        Return CByte(Value * 255.0F)
    End Function
    ''' <summary>
    ''' Same clamp for values already on a 0–255 scale; the return converts Single to Byte with
    ''' rounding, so 254.6 gives 255.
    ''' </summary>
    Public Function ByteInRange(ByVal Value As Single) As Byte
        Select Case Value
            Case Is >= 255.0F
                Return 255
            Case Is < 0
                Return 0
        End Select
        Return Value
    End Function
    ''' <summary>
    ''' Sine and cosine of an angle given in degrees, converted with PiDegree.
    ''' </summary>
    Public Function SinD(ByVal dDegree As Single) As Single
        Return Sin(PiDegree * dDegree)
    End Function
    Public Function CosD(ByVal dDegree As Single) As Single
        Return Cos(PiDegree * dDegree)
    End Function
    Public Function MAX3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        Return If(A > B, If(A > C, A, C), If(B > C, B, C))
    End Function
    Public Function MIN3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        Return If(A < B, If(A < C, A, C), If(B < C, B, C))
    End Function
    Public Function SQ(ByVal X As Single) As Single
        Return X * X
    End Function
    Public Function SQ(ByVal X As Double) As Double
        Return X * X
    End Function
    Public Function Cubed(ByVal X As Single) As Single
        Return X * X * X
    End Function
    Public Function Cubed(ByVal X As Double) As Double
        Return X * X * X
    End Function


End Module
