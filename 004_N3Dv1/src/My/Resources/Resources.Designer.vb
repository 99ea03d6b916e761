Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  Classe di risorse fortemente tipizzata per la ricerca di stringhe localizzate e così via.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Restituisce l'istanza di ResourceManager nella cache utilizzata da questa classe.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("N3Dv1.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Esegue l'override della proprietà CurrentUICulture del thread corrente per tutte le
        '''  ricerche di risorse eseguite utilizzando questa classe di risorse fortemente tipizzata.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Cerca una stringa localizzata simile a &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;root&gt;
        '''  &lt;CIE_X&gt;
        '''    &lt;value&gt;0.000129900000 0.000232100000 0.000414900000 0.000741600000 0.001368000000 0.002236000000 0.004243000000 0.007650000000 0.014310000000 0.023190000000 0.043510000000 0.077630000000 0.134380000000 0.214770000000 0.283900000000 0.328500000000 0.348280000000 0.348060000000 0.336200000000 0.31870000 [resto della stringa tagliato]&quot;; .
        '''</summary>
        Friend ReadOnly Property CIE_X() As String
            Get
                Return ResourceManager.GetString("CIE_X", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Cerca una stringa localizzata simile a &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;root&gt;
        '''  &lt;CIE_Y&gt;
        '''    &lt;value&gt;0.00003917000000 0.00006965000000 0.00012390000000 0.00021440000000 0.00037950000000 0.00062910000000 0.00120000000000 0.00216400000000 0.00399600000000 0.00640800000000 0.01212000000000 0.02184000000000 0.04000000000000 0.07300000000000 0.11600000000000 0.16840000000000 0.23000000000000 0.29800000 [resto della stringa tagliato]&quot;; .
        '''</summary>
        Friend ReadOnly Property CIE_Y() As String
            Get
                Return ResourceManager.GetString("CIE_Y", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Cerca una stringa localizzata simile a &lt;?xml version=&quot;1.0&quot; encoding=&quot;utf-8&quot; ?&gt;
        '''&lt;root&gt;
        '''  &lt;CIE_Z&gt;
        '''    &lt;value&gt;0.000606100000 0.001086000000 0.001946000000 0.003486000000 0.006450000000 0.010550000000 0.020050000000 0.036210000000 0.067850000000 0.110200000000 0.207400000000 0.371300000000 0.645600000000 1.039050000000 1.385600000000 1.622960000000 1.747060000000 1.782600000000 1.772110000000 1.74482000000 [resto della stringa tagliato]&quot;; .
        '''</summary>
        Friend ReadOnly Property CIE_Z() As String
            Get
                Return ResourceManager.GetString("CIE_Z", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
