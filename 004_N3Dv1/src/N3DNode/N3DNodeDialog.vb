' Filters and resolves node types for a selection dialog by the kind of connection they can feed.
' CheckType builds a throwaway instance of a candidate type and accepts it when one of its output
' connections has exactly the stored type name. GetReturnElement then picks that same connection
' from the node that was loaded.
Namespace N3DNode
    Public Class N3DNodeDialog
        Private m_ConnectionTypeIn As String = ""

        Public Sub New(ByVal v_LabelDialog As String, _
            ByVal v_BaseType As System.Type, _
            ByVal v_SceneElements As N3Dv1.N3DElement.BaseElements, _
            ByVal v_ConnectionTypeIn As System.Type)
            MyBase.New(v_LabelDialog, v_BaseType, v_BaseType, v_SceneElements, False)
            ' Only the full type name is kept, so matching compares exact names and a subclass of
            ' the wanted connection type does not match.
            m_ConnectionTypeIn = v_ConnectionTypeIn.FullName
            'Required by the Windows Form Designer
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call
        End Sub

        Protected Overrides Function CheckType(ByVal RootType As System.Type) As Boolean
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(GetType(BaseNode))
            Dim nn As BaseNode
            Try
                ' The type is looked up in BaseNode's assembly. A type not found there yields
                ' Nothing, and any exception is caught, so both cases end as False.
                nn = asm.CreateInstance(RootType.FullName)
            Catch ex As System.Exception
                nn = Nothing
            End Try
            If Not nn Is Nothing Then
                For Each v_N3DConnection As N3DConnection.BaseConnection In nn.OutConnections
                    If v_N3DConnection.GetType.FullName = m_ConnectionTypeIn Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        Protected Overrides Function GetReturnElement(ByVal LoadedElement As N3DElement.BaseElement) As N3DElement.BaseElement
            If TypeOf (LoadedElement) Is BaseNode Then
                ' Returns the first matching output connection; an element that is not a node, or
                ' a node with no match, gives Nothing.
                For Each v_N3DConnection As N3DConnection.BaseConnection In CType(LoadedElement, BaseNode).OutConnections
                    If v_N3DConnection.GetType.FullName = m_ConnectionTypeIn Then
                        Return v_N3DConnection
                    End If
                Next
            End If
            Return Nothing
        End Function

    End Class
End Namespace
