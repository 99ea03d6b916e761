' Exposes the render session's N as a Point3D output, optionally inverted. GetElaboration reads
' the session from In_RenderSession, calls Invert on the value when m_bInvert is set, and writes
' the result to Out_N. The invert setting is saved as the "invert" attribute and restored from it.
Imports N3Dv1.N3DNode.N3DConnection

Namespace N3DNode

    Public NotInheritable Class RayNormal
        Inherits BaseNode

#Region "Connection"

        Public ReadOnly In_RenderSession As New N3DConnection.RenderSession(Me)

#End Region

#Region "Connection"

        Public ReadOnly Out_N As N3DConnection.Point3D

#End Region

        ''' <summary>
        ''' Set through the Invert property and persisted as "invert". Initialize resets it to
        ''' False.
        ''' </summary>
        Private m_bInvert As Boolean

#Region "Initialize"

        Public Sub New()

            Me.m_colInConnection.Add(In_RenderSession, "RenderSession", True)

            Out_N = New N3DConnection.Point3D(Me)
            ' Exposed to other nodes under the name "Normal".
            Me.m_colOutConnection.Add(Out_N, "Normal", False)

            modNow3D.Initialize()

            Initialize()

        End Sub

        Private Sub Initialize()

            Try

                m_Name = "RayNormal"

                m_bInvert = False

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Clear"

        ''' <summary>
        ''' Declared without Overrides. It resets the base node and then Initialize sets m_bInvert
        ''' back to False.
        ''' </summary>
        Public Sub Clear()

            Try

                MyBase.Clear()

                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Dispose"

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not Me.m_Disposed Then

                If disposing Then

                    'Elimino tutte le connessioni 

                    Me.In_RenderSession.Dispose()
                    Me.Out_N.Dispose()

                End If

                'qua dispongo le variabili. Se sono di tipo ux oggetto chiamo il dispose dell'oggetto, altrimenti le setto a nothing

                'chiamo il dispose della mybase..

            End If

            MyBase.Dispose(disposing)

            Me.m_Disposed = True

        End Sub

#End Region


#Region "Properties"

        Public Property Invert() As Boolean
            Get
                Return Me.m_bInvert
            End Get
            Set(ByVal Value As Boolean)
                Me.m_bInvert = Value
            End Set
        End Property

#End Region

#Region "Function"

        'Elaborazione del Nodo
        Public Overrides Sub GetElaboration()

            Dim iRSession As RenderSession = Me.In_RenderSession.GetValue
            Dim iNormal As Point3D

            ' With no session, Out_N keeps the value it held before.
            If iRSession Is Nothing Then Exit Sub

            iNormal = iRSession.N

            ' Only the local copy taken from the session is inverted before output.
            If Me.m_bInvert Then iNormal.Invert()

            Me.Out_N.SetValue(iNormal)

        End Sub

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of N3DXML.N3DSchemaType))

            Dim s As New N3DXML.N3DSchemaType("N3Dv1.N3DNode.RayNormal", "Schemas/N3Dv1.N3DNode.RayNormal.v1.0.xsd", Nothing, 1.0F, "")
            s.InnerSchemas = New System.Collections.Generic.List(Of N3DXML.N3DSchemaType)

            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DElement", "Schemas/N3Dv1.N3DElement.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.BaseNode", "Schemas/N3Dv1.N3DNode.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
            s.InnerSchemas.Add(New N3DXML.N3DSchemaType("N3Dv1.N3DNode.Connections", "Schemas/N3Dv1.N3DNode.Connections.v1.0.xsd", Nothing, 1.0F, ""))

            Schemas.Add(s)

        End Sub

#End Region

#Region "XML"


        ''' <summary>
        ''' The invert flag is written in lower case, as "true" or "false".
        ''' </summary>
        Friend Overrides Sub WriteAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)

            MyBase.WriteAttributes(Attributes)

            'salvo gli attributi

            Attributes.Add(New N3DXML.N3DXMLAttribute("invert", Me.m_bInvert.ToString(g_EngCultureInfo).ToLower))

        End Sub

        Friend Overrides Sub ReadAttributes(ByRef Attributes As N3DXML.N3DXMLAttributes)

            ' If the "invert" attribute is absent, m_bInvert keeps its current value.
            If Attributes.Contains("invert") Then

                Dim sData As String

                sData = Attributes.Read("invert", False)

                If Not sData Is Nothing Then
                    ' Boolean.Parse ignores case, so it accepts both the lower-case form written
                    ' above and "True". Any other text throws FormatException.
                    Me.m_bInvert = Boolean.Parse(sData)
                End If

            End If

            MyBase.ReadAttributes(Attributes)

        End Sub


#End Region

    End Class

End Namespace
