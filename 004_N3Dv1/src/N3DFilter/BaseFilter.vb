Imports N3Dv1.N3DElement

Namespace N3DFilter

    ''' <summary>
    ''' Base Class For Filter Element
    ''' </summary>
    Public MustInherit Class BaseFilter : Inherits N3DNode.BaseNode 'BaseElement

        ''' <summary>
        ''' A map that reaches this filter through its links pushes each shading session here.
        ''' </summary>
        Private m_InRenderSession As N3DNode.N3DConnection.RenderSession

#Region " Class Initialization and Termination "

        Public Sub New()

            modNow3D.Initialize()
            Initialize()

        End Sub

        ''' <summary>
        ''' Initialize Filter
        ''' </summary>
        Private Sub Initialize()

            Try

                m_Name = "Filter"

                ' Key and old key both start as the name, so a fresh filter is keyed "Filter".
                m_OldKey = Me.m_Name 'Assegnazione nome dell'oggetto alla chiave
                MyBase.m_strKey = Me.m_Name

                m_Index = -1

                m_InRenderSession = New N3DNode.N3DConnection.RenderSession(Me)
                Me.m_colInConnection.Add(m_InRenderSession, "RenderSession", False)

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

        'Cancella il filtro
        Public Overrides Sub Clear()

            Try

                MyBase.Clear()
                ' Initialize runs after the base Clear so the name, key and Index -1 are restored.
                Initialize()

            Catch ex As Exception

                Throw New N3DException.Exception(ex)

            End Try

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Pulled through an output: the filter works on the session its map pushed in.
        ''' </summary>
        Public Overrides Sub GetElaboration()
            If m_InRenderSession.GetValue IsNot Nothing Then Me.GetElaboration(m_InRenderSession.GetValue)
        End Sub

        Public Overloads Sub GetElaboration(ByVal v_objParameter As Object)

            ' Only an object whose exact type is RenderSession is forwarded; derived types and
            ' anything else return without work.
            If v_objParameter.GetType.Equals(GetType(RenderSession)) = False Then
                Exit Sub
            End If

            Me.GetElaboration(CType(v_objParameter, RenderSession))

        End Sub

        ''' <summary>
        ''' Virtual function
        ''' </summary>
        ''' <param name="r_RenderSession">Render Sesion</param>
        Public MustOverride Overloads Sub GetElaboration(ByRef r_RenderSession As RenderSession)

#End Region

    End Class

End Namespace
