' Holds three per-axis flags that say which coordinates to negate; the Point3D * operators that
' take a Flip3D negate each component whose flag is True. The pX, pY and pZ properties wrap the
' public fields under the display names X, Y and Z for property grids. Flip3DConverter, attached
' by the attribute, reads and writes the 'x; y; z' text those grids show. ToString and Parse use a
' space-separated form instead, so the two text formats are not interchangeable.
Option Explicit On 
Option Strict On

<System.ComponentModel.TypeConverterAttribute(GetType(Flip3DConverter))> _
Public Structure Flip3D
    Implements IParseable(Of Flip3D)
    Implements IFormattable

    Public X As Boolean
    Public Y As Boolean
    Public Z As Boolean

    <System.ComponentModel.DisplayName("X")> Public Property pX() As Boolean
        Get
            Return X
        End Get
        Set(ByVal value As Boolean)
            X = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Y")> Public Property pY() As Boolean
        Get
            Return Y
        End Get
        Set(ByVal value As Boolean)
            Y = value
        End Set
    End Property

    <System.ComponentModel.DisplayName("Z")> Public Property pZ() As Boolean
        Get
            Return Z
        End Get
        Set(ByVal value As Boolean)
            Z = value
        End Set
    End Property

    Public Sub New(ByVal v_X As Boolean, ByVal v_Y As Boolean, ByVal v_Z As Boolean)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    ''' <summary>
    ''' [False] keeps the default value with all flags False, so multiplying a Point3D by it changes
    ''' nothing; [True] negates every axis.
    ''' </summary>
    Public Shared ReadOnly [False] As Flip3D
    Public Shared ReadOnly [True] As New Flip3D(True, True, True)

    ''' <summary>
    ''' Compares flag by flag and stops at the first difference; the &lt;&gt; operator below is its
    ''' exact negation.
    ''' </summary>
    Public Overloads Shared Operator =(ByVal A As Flip3D, ByVal B As Flip3D) As Boolean
        If A.X <> B.X Then Return False
        If A.Y <> B.Y Then Return False
        If A.Z <> B.Z Then Return False
        Return True
    End Operator

    Public Overloads Shared Operator <>(ByVal A As Flip3D, ByVal B As Flip3D) As Boolean
        If A.X <> B.X Then Return True
        If A.Y <> B.Y Then Return True
        If A.Z <> B.Z Then Return True
        Return False
    End Operator
    ''' <summary>
    ''' Toggles every flag in place; because Flip3D is a structure, calling it on a copy leaves the
    ''' original unchanged.
    ''' </summary>
    Public Sub Invert()
        X = Not X
        Y = Not Y
        Z = Not Z
    End Sub

#Region "IParseable(Of Flip3D) Members"

    ''' <summary>
    ''' The format argument is ignored; each Boolean is written through Boolean.ToString and joined
    ''' by single spaces, as in 'True False True', which is the form Parse reads back.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        Return X.ToString(formatProvider) & " " & Y.ToString(formatProvider) & " " & Z.ToString(formatProvider)
    End Function
    ''' <summary>
    ''' Also ignores format and always uses g_EngCultureInfo; the parameterless ToString ends up
    ''' here.
    ''' </summary>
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
    ''' Needs exactly three parts after splitting on single spaces, so 'True False True' parses
    ''' while a doubled space gives four parts and fails. The provider is not passed to
    ''' Boolean.Parse, which ignores case. Every failure, including a wrong count, is rethrown as
    ''' 'Flip3D type mismatch' wrapping the cause; the instance it is called on is not read.
    ''' </summary>
    Public Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As Flip3D Implements IParseable(Of Flip3D).Parse
        Try
            Dim ss() As String
            Dim Xc, Yc, Zc As Boolean
            ss = Split(Value, " ")
            If ss.Length = 3 Then
                Xc = Boolean.Parse(ss(0))
                Yc = Boolean.Parse(ss(1))
                Zc = Boolean.Parse(ss(2))

                Return New Flip3D(Xc, Yc, Zc)
            End If
            Throw New Exception
        Catch ex As Exception
            Throw New Exception("Flip3D type mismatch", ex)
        End Try
    End Function
    Public Function Parse(ByVal Value As String) As Flip3D
        Return Parse(Value, g_EngCultureInfo)
    End Function
#End Region

End Structure
Class Flip3DConverter
    Inherits System.ComponentModel.ExpandableObjectConverter
    Public Overloads Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function
    ''' <summary>
    ''' Splits on ';', and Boolean.Parse tolerates the space ConvertTo writes after each separator.
    ''' Fewer than three parts indexes past the array, and that or any bad flag is rethrown as an
    ''' ArgumentException naming the sample format; parts after the third are ignored.
    ''' </summary>
    Public Overloads Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            Try
                Dim s As String = CType(value, String)
                Dim txtS() As String
                txtS = Split(s, ";")
                If IsNothing(txtS) = False Then
                    Dim newVal As New Flip3D
                    If IsNothing(txtS(0)) = False Then newVal.X = Boolean.Parse(txtS(0))
                    If IsNothing(txtS(1)) = False Then newVal.Y = Boolean.Parse(txtS(1))
                    If IsNothing(txtS(2)) = False Then newVal.Z = Boolean.Parse(txtS(2))
                    Return newVal
                End If

            Catch ex As Exception
                Throw New ArgumentException("Can not convert '" & value.ToString() & "' to type Flip3D (es: 'x; y; z')")
            End Try
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        If destinationType Is GetType(String) AndAlso TypeOf value Is Flip3D Then
            Dim p As Flip3D = CType(value, Flip3D)
            ' Joins the flags with '; ', the separator ConvertFrom splits on.
            Return p.X.ToString(g_EngCultureInfo) & "; " + p.Y.ToString(g_EngCultureInfo) & "; " + p.Z.ToString(g_EngCultureInfo)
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
