' Declares two value types that hold per-object transform state for animation. TrasformList keeps
' separate translation, rotation and scale matrices alongside the values they come from: angles,
' cached sines and cosines, position, scale factors and a quaternion. typeTransform pairs each
' forward matrix, including the OnlyChild variants, with an inverse. Both set every matrix in
' Initialize to Matrix4.GetDefault, which is the all-zero matrix rather than the identity, so each
' matrix has to be assigned before it has any useful effect on points.
Option Strict Off
Option Explicit On 
Imports System.Drawing

#Region "Animation"

Public Structure TrasformList
    Public arMatrix As Matrix4
    Public arTraslateMatrix As Matrix4
    Public arRotationMatrix As Matrix4
    Public arScaleMatrix As Matrix4

    'Altre variabili utili
    Public Sin_RotX, Sin_RotY, Sin_RotZ As Single
    Public Cos_RotX, Cos_RotY, Cos_RotZ As Single
    Public AngX, AngY, AngZ As Single
    Public PosX, PosY, PosZ As Single
    Public ScaleX, ScaleY, ScaleZ As Single
    Public Scale As Single
    Public UseRotation As Boolean
    Public Quaternion As Quaternion

    ''' <summary>
    ''' A shared template whose Initialize has already run. Copying it gives cosines of 1, sines of
    ''' 0 and scale factors of 1, consistent with zero angles.
    ''' </summary>
    Public Shared ReadOnly [Default] As New TrasformList(True)
    ''' <summary>
    ''' With False, Me.New() leaves every field zero, including the cosines and the scale factors.
    ''' </summary>
    Public Sub New(ByVal bGetDefault As Boolean)
        Me.New()
        If bGetDefault Then Initialize()
    End Sub
    ''' <summary>
    ''' The sine fields, angles and positions are not touched and keep their current values. On a
    ''' freshly zeroed structure they are 0, which matches the cosines of 1 set here.
    ''' </summary>
    Public Sub Initialize()
        Me.arMatrix = Matrix4.GetDefault
        Me.arTraslateMatrix = Matrix4.GetDefault
        Me.arRotationMatrix = Matrix4.GetDefault
        Me.arScaleMatrix = Matrix4.GetDefault
        Me.Cos_RotX = 1
        Me.Cos_RotY = 1
        Me.Cos_RotZ = 1

        Me.ScaleX = 1 : Me.ScaleY = 1 : Me.ScaleZ = 1
        Me.Scale = 1

        Me.Quaternion.set_Values(1, 1, 1, 1)
    End Sub
End Structure

Public Structure typeTransform

    'Trasformation
    Public Transform As Matrix4
    Public Rotation As Matrix4
    Public Scale As Matrix4
    Public RotationScale As Matrix4

    Public TransformOnlyChild As Matrix4
    Public RotationScaleOnlyChild As Matrix4
    Public RotationOnlyChild As Matrix4
    Public ScaleOnlyChild As Matrix4


    'InverseTrasformation
    Public InverseTransform As Matrix4
    Public InverseRotation As Matrix4
    Public InverseScale As Matrix4
    Public InverseRotationScale As Matrix4

    Public InverseTransformOnlyChild As Matrix4
    Public InverseRotationScaleOnlyChild As Matrix4
    Public InverseRotationOnlyChild As Matrix4
    Public InverseScaleOnlyChild As Matrix4

    Public RotationNoQuaternion As Matrix4


    ''' <summary>
    ''' Through VertexMultiply, a zero matrix maps every point to the origin, so these fields have
    ''' no useful effect until they are assigned real transforms.
    ''' </summary>
    Public Sub Initialize()
        Me.Transform = Matrix4.GetDefault
        Me.Rotation = Matrix4.GetDefault
        Me.Scale = Matrix4.GetDefault
        Me.RotationScale = Matrix4.GetDefault

        Me.TransformOnlyChild = Matrix4.GetDefault
        Me.RotationScaleOnlyChild = Matrix4.GetDefault
        Me.RotationOnlyChild = Matrix4.GetDefault
        Me.ScaleOnlyChild = Matrix4.GetDefault

        Me.InverseTransform = Matrix4.GetDefault
        Me.InverseRotation = Matrix4.GetDefault
        Me.InverseScale = Matrix4.GetDefault
        Me.InverseRotationScale = Matrix4.GetDefault

        Me.InverseTransformOnlyChild = Matrix4.GetDefault
        Me.InverseRotationScaleOnlyChild = Matrix4.GetDefault
        Me.InverseRotationOnlyChild = Matrix4.GetDefault
        Me.InverseScaleOnlyChild = Matrix4.GetDefault

        Me.RotationNoQuaternion = Matrix4.GetDefault
    End Sub

    ''' <summary>
    ''' New typeTransform already zeroes every field; Initialize then assigns the zero matrix to
    ''' each one explicitly.
    ''' </summary>
    Public Shared Function GetDefault() As typeTransform
        Dim Ris As typeTransform
        Ris = New typeTransform
        Ris.Initialize()
        Return Ris
    End Function
End Structure

#End Region '-----------------------------------------------------------
