' Design-time support for connections in a property grid, plus the typed connection classes used
' by nodes. ConnectionConverter and ConnectionEditor together drive a map's "Node" property: the
' converter shows the linked source node's name, and the editor opens a node dialog to choose a
' new source. ConnectionPropertyDescriptor shows one entry of a BaseConnections collection as a
' grid row. The remaining classes each fix BaseConnection(Of T) to one value type and pass the
' owning filter node on; the Integer, Single and String classes also parse values from text.
Namespace N3DNode.N3DConnection

#Region " ConnectionsConverter "
    ''' <summary>
    ''' Expands a connections object in a grid; every conversion is handed to
    ''' ExpandableObjectConverter, and String is also reported as a source type.
    ''' </summary>
    Friend Class ConnectionsConverter
        Inherits System.ComponentModel.ExpandableObjectConverter

        Public Overloads Overrides Function CanConvertFrom( _
             ByVal context As System.ComponentModel.ITypeDescriptorContext, _
             ByVal sourceType As Type) As Boolean
            If sourceType Is GetType(System.String) Then
                Return True
            End If

            Return MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overloads Overrides Function ConvertFrom( _
             ByVal context As System.ComponentModel.ITypeDescriptorContext, _
             ByVal culture As System.Globalization.CultureInfo, _
             ByVal value As Object) As Object
            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        Public Overloads Overrides Function ConvertTo( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext, _
            ByVal culture As System.Globalization.CultureInfo, _
            ByVal value As Object, _
            ByVal destinationType As System.Type) As Object

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overloads Overrides Function CanConvertTo( _
                ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                ByVal destinationType As System.Type) As Boolean

            Return MyBase.CanConvertTo(context, destinationType)
        End Function
    End Class
#End Region

#Region " ConnectionConverter "
    ''' <summary>
    ''' Reports that it can convert to any type, and always answers with a string.
    ''' </summary>
    Friend Class ConnectionConverter
        Inherits System.ComponentModel.ExpandableObjectConverter

        Public Overloads Overrides Function ConvertTo( _
            ByVal context As System.ComponentModel.ITypeDescriptorContext, _
            ByVal culture As System.Globalization.CultureInfo, _
            ByVal value As Object, _
            ByVal destinationType As System.Type) As Object

            ' Nothing means no source is linked. Otherwise the value must be a BaseConnection, and
            ' the text is the name of the node that owns it, not of the connection itself.
            If value Is Nothing Then Return "(none)"
            Dim v_Connection As BaseConnection = CType(value, BaseConnection)
            Return v_Connection.Node.Name
        End Function

        Public Overloads Overrides Function CanConvertTo( _
                ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                ByVal destinationType As System.Type) As Boolean

            Return True
        End Function

    End Class
#End Region

#Region " ConnectionEditor "
    ''' <summary>
    ''' Modal style gives the grid's "..." button, which calls EditValue.
    ''' </summary>
    Public Class ConnectionEditor
        Inherits System.Drawing.Design.UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context _
            As System.ComponentModel.ITypeDescriptorContext) _
            As System.Drawing.Design.UITypeEditorEditStyle

            Return System.Drawing.Design.UITypeEditorEditStyle.Modal

        End Function

        Public Overrides Function EditValue(ByVal context _
            As System.ComponentModel.ITypeDescriptorContext, _
            ByVal provider As System.IServiceProvider, _
            ByVal value As Object) As Object

            Dim edSvc As System.Windows.Forms.Design.IWindowsFormsEditorService

            edSvc = provider.GetService( _
                GetType(System.Windows.Forms.Design.IWindowsFormsEditorService))
            ' The editor service is only checked for presence; without it, no dialog opens and the
            ' value is returned unchanged.
            If Not edSvc Is Nothing Then
                ' context.Instance is assumed to be a BaseMap, so this editor fits only map
                ' properties such as InConnectionLinked.
                Dim r_Map As N3Dv1.N3DMap.BaseMap = context.Instance()
                ' The dialog receives the runtime type of the map's input connection, which for a
                ' Color map is N3DNode.N3DConnection.Color.
                Dim v_Dialog As New N3DNodeDialog("Shader", GetType(N3DNode.BaseNode), Nothing, r_Map.InConnection.GetType)
                v_Dialog.ShowDialog()
                ' The output chosen becomes the property value; after Cancel ReturnElement is
                ' Nothing and the incoming value is kept.
                Return If(v_Dialog.ReturnElement, value)
            Else
                Return value
            End If
        End Function
    End Class
#End Region

#Region " ConnectionPropertyDescriptor "
    ''' <summary>
    ''' Each member reads collection(index) afresh, so if the collection changes, the row shows
    ''' whatever now sits at that index; the component argument is ignored throughout.
    ''' </summary>
    Public Class ConnectionPropertyDescriptor
        Inherits System.ComponentModel.PropertyDescriptor

        Private collection As BaseConnections = Nothing
        Private index As Integer = -1

        Public Sub New(ByVal coll As BaseConnections, ByVal idx As Integer)
            ' The property name is "#" plus the index, so index 2 gives "#2"; the grid uses the
            ' connection's Key as the label instead.
            MyBase.New("#" & idx.ToString(), Nothing)
            collection = coll
            index = idx
        End Sub

        Public Overrides ReadOnly Property Attributes() As System.ComponentModel.AttributeCollection
            Get
                Return New System.ComponentModel.AttributeCollection(Nothing)
            End Get
        End Property

        Public Overrides ReadOnly Property Description() As String
            Get
                Dim objConnection As BaseConnection = collection(index)
                ' Tooltip text: a connection of type X with name A and key K gives
                ' "Type=X,Name=A,Key=K".
                Return "Type=" & objConnection.GetType().ToString() _
                        & ",Name=" & objConnection.Name _
                        & ",Key=" & objConnection.Key
            End Get
        End Property

        Public Overrides ReadOnly Property DisplayName() As String
            Get
                Dim objConnection As BaseConnection = collection(index)
                Return objConnection.Key
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "#" & index.ToString()
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return True
        End Function

        Public Overrides ReadOnly Property ComponentType() As System.Type
            Get
                ' The collection's type, not the connection's, is reported as the owning component
                ' type.
                Return collection.GetType()
            End Get
        End Property

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return collection(index)
        End Function

        Public Overrides ReadOnly Property IsReadOnly() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType() As System.Type
            Get
                Return collection(index).GetType()
            End Get
        End Property

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return True
        End Function
    End Class
#End Region

#Region " Instance "
    ''' <summary>
    ''' BaseInstance, BaseMaterial, BaseShape, Color, Point3D, PointF2D and RenderSession only bind
    ''' the value type and pass the filter node to the base.
    ''' </summary>
    Public Class BaseInstance
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.N3DInstance.BaseInstance)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " Material "
    Public Class BaseMaterial
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.N3DMaterial.BaseMaterial)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " Shape "
    Public Class BaseShape
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.N3DShape.BaseShape)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " Color "
    Public Class Color
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.N3DColor.ColorF)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " Integer "
    Public Class [Integer]
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of Int32)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub

        ''' <summary>
        ''' v_Linkable is passed to the base unchanged; in this file, only Integer and Single offer
        ''' this overload.
        ''' </summary>
        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode, ByVal v_Linkable As Boolean)
            MyBase.New(v_Filter, v_Linkable)
        End Sub

        Public Overrides Sub SetValueFromString(ByVal Value As String)
            ' Parses with g_EngCultureInfo, the culture BaseMap uses for numbers in XML. "42" sets
            ' 42; text that is not an integer throws FormatException, and a value beyond Int32,
            ' such as "2147483648", throws OverflowException.
            SetValue(Int32.Parse(Value, g_EngCultureInfo))
        End Sub
    End Class
#End Region

#Region " Point3D "
    Public Class Point3D
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.Point3D)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " PointF2D "
    Public Class PointF2D
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.PointF2D)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " RenderSession "
    ''' <summary>
    ''' This is the connection type BaseMap.SetRenderSession collects and Get_Value feeds with the
    ''' current session.
    ''' </summary>
    Public Class RenderSession
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of N3Dv1.RenderSession)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub
    End Class
#End Region

#Region " Single "
    Public Class [Single]
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of Single)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode, ByVal v_Linkable As Boolean)
            MyBase.New(v_Filter, v_Linkable)
        End Sub

        Public Overrides Sub SetValueFromString(ByVal Value As String)
            ' Same culture as BaseMap's intensity attribute, so text formatted that way parses
            ' back to the same value; text that is not a number throws.
            SetValue(Single.Parse(Value, g_EngCultureInfo))
        End Sub
    End Class
#End Region

#Region " String "
    Public Class [String]
        Inherits N3Dv1.N3DNode.N3DConnection.BaseConnection(Of String)

        Public Sub New(ByVal v_Filter As N3Dv1.N3DNode.BaseNode)
            MyBase.New(v_Filter)
        End Sub

        Public Overrides Sub SetValueFromString(ByVal Value As String)
            ' No parsing is needed: the text itself becomes the value.
            SetValue(Value)
        End Sub
    End Class
#End Region


End Namespace
