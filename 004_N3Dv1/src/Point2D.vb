' Holds an integer 2D point with equality operators, a type converter attribute, and a text form
' of two numbers separated by a single space. The pX and pY properties read and write the public X
' and Y fields under the display names X and Y. All ToString overloads funnel into the
' IFormattable one, and Parse reverses that text form.
Option Strict Off
Option Explicit On 
Imports System.Drawing

''' <summary>
''' Struttura gestisce coordinate 2D numeriche integer.
''' </summary>
<System.ComponentModel.TypeConverter(GetType(Point2DConverter))> _
Public Structure Point2D
    Implements System.IFormattable, IParseable(Of Point2D)

    ''' <summary>
    ''' Genera un nuovo punto 2D integer.
    ''' </summary>
    ''' <param name="v_X">X coordinate.</param>
    ''' <param name="v_Y">Y coordinate.</param>
    Public Sub New(ByVal v_X As Integer, ByVal v_Y As Integer)
        Me.New()
        Me.X = v_X
        Me.Y = v_Y
    End Sub

    ''' <summary>
    ''' X coordinate.
    ''' </summary>
    <System.ComponentModel.DisplayName("X")> _
    Public Property pX() As Integer
        Get
            Return Me.X
        End Get
        Set(ByVal Value As Integer)
            Me.X = Value
        End Set
    End Property

    ''' <summary>
    ''' Y coordinate.
    ''' </summary>
    <System.ComponentModel.DisplayName("Y")> _
    Public Property pY() As Integer
        Get
            Return Me.Y
        End Get
        Set(ByVal Value As Integer)
            Me.Y = Value
        End Set
    End Property

    Public X As Integer
    Public Y As Integer

#Region "Comparer"

    ''' <summary>
    ''' Points are equal only when both coordinates match; a mismatch on X returns early without
    ''' checking Y.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal A As Point2D, ByVal B As Point2D) As Boolean
        If A.X <> B.X Then Return False
        If A.Y <> B.Y Then Return False
        Return True
    End Operator

    Public Overloads Shared Operator <>(ByVal A As Point2D, ByVal B As Point2D) As Boolean
        If A.X <> B.X Then Return True
        If A.Y <> B.Y Then Return True
        Return False
    End Operator

#End Region '--------------------

#Region "Format"

    ''' <summary>
    ''' The format string is ignored; only the provider affects how the numbers are written.
    ''' Example: X = 3 and Y = -4 give the text 3 -4.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Return Me.X.ToString(formatProvider) & " " & _
            Me.Y.ToString(formatProvider)
    End Function

    ''' <summary>
    ''' Ignores its format argument and always uses g_EngCultureInfo, so the parameterless ToString
    ''' gives the same text for any format.
    ''' </summary>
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
    ''' Reads no field of the instance, so any Point2D value can serve as the receiver. Splitting on
    ''' a single space must give exactly two tokens: 3 -4 parses, while 3 and -4 separated by two
    ''' spaces yields three tokens and fails.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Point2D Implements N3Dv1.IParseable(Of Point2D).Parse
        Dim ro() As String

        Try
            ro = Split(Value, " ")

            If ro.Length = 2 Then
                Dim v_X As Integer = Integer.Parse(ro(0), formatProvider)
                Dim v_Y As Integer = Integer.Parse(ro(1), formatProvider)
                Return New Point2D(v_X, v_Y)
            Else
                Throw New System.Exception
            End If

        Catch ex As Exception
            ' Every failure, whether from a wrong token count or from Integer.Parse, is rethrown
            ' as a plain Exception with the original as InnerException.
            Throw New System.Exception("Point2D type mismatch", ex)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same culture as the parameterless ToString, so that output parses back.
    ''' </summary>
    Public Overloads Function Parse(ByVal Value As String) As Point2D
        Return Me.Parse(Value, g_EngCultureInfo)
    End Function

#End Region '---------------------

End Structure
