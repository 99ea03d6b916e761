' Serves as the base for nodes that produce one single-precision value kept between 0 and 1, with
' optional inversion. A derived class fills Out_Single in GetElaborationUnit. GetElaboration calls
' it first, clamps the result, applies Invert, and writes the final value back to the same output.
' The Invert flag is shared state: the property, Clear and the XML read and write methods all use
' it, and it is stored as the "invert" attribute.
Imports System.ComponentModel
Namespace N3DNode

#Region " Single Unit "
    Public MustInherit Class SingleUnit
        Inherits BaseNode

        ''' <summary>
        ''' Backing field for Invert; Initialize resets it to False on construction and on Clear.
        ''' </summary>
        Protected m_bInvert As Boolean

        Public ReadOnly Out_Single As N3DConnection.Single = New N3DConnection.Single(Me)

        Sub New()
            MyBase.New()

            ' ++++++ {Start} New Connection ++++++
            Me.m_colOutConnection.Add(Me.Out_Single, "Single", False)
            ' ++++++ {End} New Connection ++++++

            Call modNow3D.Initialize()

            Call Me.Initialize()
        End Sub

        Private Sub Initialize()
            Try
                Me.m_Name = "SingleUnit"
                Me.m_OldKey = Me.m_Name
                Me.m_strKey = Me.m_Name
                Me.m_bInvert = False

            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Overloads Overrides Sub Clear()
            Try
                MyBase.Clear()

                Me.Initialize()
            Catch ex As Exception
                Throw New N3DException.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Me.m_Disposed = False Then
                If disposing Then
                    If Me.Out_Single IsNot Nothing Then
                        Call Me.Out_Single.Dispose()

                    End If
                End If
            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#Region " Properties "
        <CategoryAttribute("Filters")> _
        Public Property Invert() As Boolean
            Get
                Return Me.m_bInvert
            End Get
            Set(ByVal value As Boolean)
                Me.m_bInvert = value
            End Set
        End Property

#End Region

        Overrides Sub GetElaboration()
            ' The derived class must write its raw value to Out_Single here, because the clamp
            ' below reads it back from that output.
            Call Me.GetElaborationUnit()

            ' clamp the output if necessary
            Dim fOut As Single = Clamp(Me.Out_Single.Value, 0.0F, 1.0F)

            ' invert it, if necessary
            If Me.m_bInvert Then
                ' With Invert on, 0.3 becomes 0.7 and a clamped 1.0 becomes 0.0. Clamping first
                ' keeps the inverted value inside 0 to 1 as well.
                fOut = 1.0F - fOut
            End If

            ' set the output
            Me.Out_Single.SetValue(fOut)
        End Sub

#Region " Data Xml "
        ' write method
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)
            Call MyBase.WriteAttributes(Attributes)

            With Attributes
                ' Formatted with the engine's culture and lower-cased, so the attribute is written
                ' as "true" or "false".
                .Add(New N3DXML.N3DXMLAttribute("invert", Me.m_bInvert.ToString(modNow3D.g_EngCultureInfo).ToLower))
            End With
        End Sub
        ' read method
        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)

            ' Read
            If Attributes.Contains("invert") Then
                Dim s As String = Attributes.Read("invert", False)
                If s IsNot Nothing Then
                    ' Boolean.Parse accepts "true" or "false" in any letter case and throws a
                    ' FormatException on any other text.
                    Me.m_bInvert = Boolean.Parse(s)
                End If
            End If

            ' Base attributes are read after invert, the reverse of the order WriteAttributes
            ' uses.
            Call MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

#Region " Base Node Impl. "

        Protected MustOverride Sub GetElaborationUnit()

#End Region ' BaseNode Impl.

    End Class
#End Region

End Namespace
