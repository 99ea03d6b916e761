''' <summary>
''' Shared math helpers for the engine. They cover degree and radian conversion through fixed
''' factors, clamping to ranges, angle lookup from X and Y in degrees or radians, arc cosine and arc
''' sine built from Atan, truncating remainders, byte conversion of 0..1 or 0..255 values, and small
''' min, max, power and random helpers. The functions keep no state of their own, except that
''' RandFrom reseeds the VB random generator on each call.
''' </summary>
Friend Module modCommons

    ' VARIABILI GLOBALI WINDOWS
    Public Const Pi As Double = 3.14159265358979
    ''' <summary>
    ''' PiRadians is about 180/π and PiDegree about π/180, so Degree(1.5708) gives about 90 and
    ''' Radians(90) gives about 1.5708.
    ''' </summary>
    Private Const PiRadians As Double = 57.29577952
    Private Const PiDegree As Double = 0.017453292
    ''' <summary>
    ''' cstAtn1 is about π/2.
    ''' </summary>
    Public Const cstAtn1 As Single = 1.570796F
    Public Const cstDivideHalf As Single = 1.0F / 2.0F
    Public Const cstMaxAngle As Integer = 360
    ' COMMONS FUNCTIONS

    ' Restituisce il valore angolare in gradi partendo da Radiante
    Public Function Degree(ByVal Radians As Single) As Single
        Return CType(Radians * PiRadians, Single)
    End Function
    Public Function Degree(ByVal Radians As Double) As Double
        Return Radians * PiRadians
    End Function
    ' Restituisce il valore angolare in radiante partendo da gradi
    Public Function Radians(ByVal Degree As Single) As Single
        Return CType(Degree * PiDegree, Single)
    End Function
    Public Function Radians(ByVal Degree As Double) As Double
        Return Degree * PiDegree
    End Function
    ' Funzioni generiche controllo del rango

    Public Function NumberInRange(ByVal Value As Double, ByVal Range As Double) As Double
        ' Limits the magnitude to Range and keeps the sign, so (-7, 5) gives -5 and (3, 5) gives
        ' 3.
        If Math.Abs(Value) > Range Then Return Math.Sign(Value) * Range Else Return Value
    End Function

    Public Function NumberInRange(ByVal Value As Single, ByVal Range As Single) As Single
        If Math.Abs(Value) > Range Then Return Math.Sign(Value) * Range Else Return Value
    End Function
    ''' <summary>
    ''' Math.Abs throws OverflowException for Int32.MinValue, so that value cannot pass through this
    ''' overload.
    ''' </summary>
    Public Function NumberInRange(ByVal Value As Int32, ByVal Range As Int32) As Int32
        If Math.Abs(Value) > Range Then Return Math.Sign(Value) * Range Else Return Value
    End Function
    ''' <summary>
    ''' The upper bound is tested first, so when sMin exceeds sMax, a value above sMax returns sMax.
    ''' </summary>
    Public Function Clamp(ByVal A As Single, ByVal sMin As Single, ByVal sMax As Single) As Single
        If A > sMax Then Return sMax
        If A < sMin Then Return sMin
        Return A
    End Function
    Public Function Clamp(ByVal A As Integer, ByVal sMin As Integer, ByVal sMax As Integer) As Integer
        If A > sMax Then Return sMax
        If A < sMin Then Return sMin
        Return A
    End Function

    Public Function AngleInRange(ByVal Value As Double) As Double
        ' Clamps rather than wraps: 370 gives 360 and -10 gives 0.
        If Value > 360 Then Return 360 Else If Value < 0 Then Return 0 Else Return Value
    End Function
    Public Function AngleInRange(ByVal Value As Single) As Single
        If Value > 360 Then Return 360 Else If Value < 0 Then Return 0 Else Return Value
    End Function
    ' Funzione utilizzata per la riproduzione dei campioni ritardati.
    Public Function Sinc(ByVal X As Single) As Single
        ' La funzione SINC è utilizzata per estrapolare dall'artificio del suono il campione che andrà perso
        ' nell'intervallo ridotto in seguito al ritardo di un altro campione.
        If Math.Abs(X) < 0.000000001F Then Return 1.0
        ' A magnitude below 1e-9 returns 1, the limit of sin(X)/X at zero, instead of evaluating
        ' 0/0.
        Return CType(Math.Sin(X) / X, Single)
    End Function
    ' Restituisce il valore intero più grande non superiore a X 
    Public Function Floor(ByVal X As Single) As Single
        ' Int rounds toward negative infinity, so -1.5 gives -2, where Fix would give -1.
        Return Int(X)
    End Function
    ' Permette di calcolare l'angolo associato per il cerchio Trigonometrico in base ai punti X, Y.
    Public Function CercaAngolo(ByVal X As Single, ByVal Y As Single) As Single
        ' Gli angoli del cerchio goniometrico sono espressi nel range [0, 360°]
        ' L'angolo discreto di Y/X è calcolato tramite Arc Tangente.

        Dim rAngle As Single
        ' Atan covers only -90..90 degrees, so the quadrant is fixed afterwards. X < 0 adds 180 (X
        ' = -1, Y = 1 gives -45 + 180 = 135), and X ≥ 0 with Y < 0 adds 360 (X = 1, Y = -1 gives
        ' 315). X = 0 gives 90 or 270, and the origin gives 0.
        If X <> 0 Then
            rAngle = CType(Math.Atan(Y / X) * PiRadians, Single)
        Else
            rAngle = Math.Sign(Y) * 90
        End If

        If X < 0 Then
            rAngle += 180.0F
        Else
            If Y < 0 Then rAngle += 360.0F
        End If

        Return rAngle
    End Function
    ''' <summary>
    ''' Takes a cosine in -1..1 and returns radians in 0..π as atan(-x/√(1 − x²)) + π/2, so 0 gives
    ''' about 1.5708. Inputs at or beyond ±1 return 0 or Pi.
    ''' </summary>
    Public Function ArcCos(ByVal Degree As Double) As Double
        Dim dYAC As Double = -Degree * Degree + 1
        If dYAC <= 0 Then
            If Degree > 0 Then ArcCos = 0 Else ArcCos = Pi
        Else
            ArcCos = Math.Atan(-Degree / System.Math.Sqrt(dYAC)) + 1.570796012878418
        End If
    End Function
    ''' <summary>
    ''' Negative results are shifted by 2π, so the output lies in 0..2π: -0.5 gives about 5.7596
    ''' instead of -0.5236. An input of 1 or more gives π/2, and -1 or less gives 3π/2.
    ''' </summary>
    Public Function ArcSin(ByVal Degree As Double) As Double
        Dim dXAS As Double = -Degree * Degree + 1
        If dXAS <= 0 Then
            If Degree > 0 Then ArcSin = 1.570796326794895 Else ArcSin = 4.712388980384685
        Else
            ArcSin = Math.Atan(Degree / System.Math.Sqrt(dXAS))
            If ArcSin < 0.0 Then ArcSin += 6.28318530717958
        End If
    End Function
    ' Gradi dell'inclinazione sull'asse delle X.
    Public Function Atan2(ByVal X As Single, ByVal Y As Single) As Single
        ' The result is CercaAngolo's 0..360 angle in radians, so it lies in 0..2π rather than
        ' -π..π.
        Atan2 = Radians(CercaAngolo(X, Y))
    End Function
    Public Function ModSingle(ByVal A As Single, ByVal B As Int32) As Single
        ' Fix truncates toward zero, so the remainder takes A's sign: (-7.5, 2) gives -1.5.
        ' ModSingle then rounds to Int32 with halves to even, so (7.5, 2) gives 2, while
        ' ModSingle2 keeps 1.5.
        Return CType(A - B * Fix(A / B), Int32)
    End Function
    Public Function ModSingle2(ByVal A As Single, ByVal B As Int32) As Single
        Return A - B * Fix(A / B)
    End Function
    Public Function ModSingleInt(ByVal A As Single, ByVal B As Int32) As Int32
        Return CType(A - B * Fix(A / B), Int32)
    End Function
    Public Function QuickMin(ByVal A As Single, ByVal B As Single) As Single
        If A < B Then Return A Else Return B
    End Function
    Public Function QuickMax(ByVal A As Single, ByVal B As Single) As Single
        If A > B Then Return A Else Return B
    End Function
    Public Function ByteInRangeOneUnit(ByVal Value As Single) As Byte
        ' Byte Value Input Clamp&Round
        Select Case Value
            Case Is >= 1.0F
                Return System.Byte.MaxValue
            Case Is < 0.0F
                Return System.Byte.MinValue
            Case Else
                ' Inside the range, CType rounds to nearest with halves to even, so 0.5 gives
                ' 127.5 and then 128.
                Return CType(Value * 255.0F, Byte)
        End Select
    End Function
    Public Function ByteInRange(ByVal Value As Single) As Byte
        ' Byte Value Input Clamp&Round
        Select Case Value
            Case Is >= 255.0F
                Return System.Byte.MaxValue
            Case Is < 0.0F
                Return System.Byte.MinValue
            Case Else
                Return CType(Value, Byte)
        End Select
    End Function
    Public Function SinD(ByVal dDegree As Single) As Single
        Return CType(System.Math.Sin(PiDegree * dDegree), Single)
    End Function
    Public Function CosD(ByVal dDegree As Single) As Single
        Return CType(System.Math.Cos(PiDegree * dDegree), Single)
    End Function
    Public Function MAX3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        If A > B Then
            If A > C Then Return A Else Return C
        Else
            If B > C Then Return B Else Return C
        End If
    End Function
    Public Function MIN3(ByVal A As Single, ByVal B As Single, ByVal C As Single) As Single
        If A < B Then
            If A < C Then Return A Else Return C
        Else
            If B < C Then Return B Else Return C
        End If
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
    Public Function RandFrom(ByVal A As Single, ByVal B As Single) As Single
        ' Each call reseeds Rnd with a negative value built from the previous Rnd and the seconds
        ' since midnight. It then returns A + (B − A) times a value in [0, 1), so A = 2 and B = 4
        ' give a number from 2 up to but not including 4.
        Rnd(-Rnd() * CSng(DateAndTime.Timer))
        Return A + (B - A) * Rnd()
    End Function
    ' Permette di scambiare due valori tra loro
    Public Sub Swap(ByRef A As Single, ByRef B As Single)
        Dim rTemp As Single = A
        A = B
        B = rTemp
    End Sub

End Module
