' Defines the contract for shading engines: one method turning a render session, the light list
' and a material into a surface color. The TypeConverter attribute makes engines expandable in
' property editors, and EngineConverter leaves both conversion calls to ExpandableObjectConverter.
Imports N3Dv1.N3DInstance
Imports N3Dv1.N3DMaterial

Namespace N3DEngine
    <System.ComponentModel.TypeConverter(GetType(EngineConverter))> _
    Public MustInherit Class BaseEngine : Inherits N3DElement.BaseElement

#Region " Methods "

    Public MustOverride Function Get_SurfaceRT(ByRef r_RenderSession As RenderSession, _
                                               ByRef arLights() As Light, _
                                               ByVal v_Material As BaseMaterial) As N3DColor.RTColor

#End Region

End Class

Friend Class EngineConverter : Inherits ComponentModel.ExpandableObjectConverter

    Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                                                  ByVal culture As System.Globalization.CultureInfo, _
                                                  ByVal value As Object, _
                                                  ByVal destinationType As System.Type) As Object

        ' Conversion is left entirely to the base converter.
        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, _
                                           ByVal destinationType As System.Type) As Boolean

        ' Reports the destination types the base converter supports; ConvertTo then defers to the base
        ' converter.
        Return MyBase.CanConvertTo(context, destinationType)

    End Function

End Class

End Namespace
