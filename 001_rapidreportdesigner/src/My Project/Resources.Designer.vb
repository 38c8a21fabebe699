Namespace My.Resources

    ''' <summary>
    '''   厳密に型指定されたリソース クラス (Resources.resx)
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("rapidreport.designer.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property element_def() As String
            Get
                Return ResourceManager.GetString("element_def", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property element_base_def() As String
            Get
                Return ResourceManager.GetString("element_base_def", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property element_base2_def() As String
            Get
                Return ResourceManager.GetString("element_base2_def", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property formatter_def() As String
            Get
                Return ResourceManager.GetString("formatter_def", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property help_component() As String
            Get
                Return ResourceManager.GetString("help_component", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property help_property() As String
            Get
                Return ResourceManager.GetString("help_property", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property help_method() As String
            Get
                Return ResourceManager.GetString("help_method", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property help_operator() As String
            Get
                Return ResourceManager.GetString("help_operator", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property wizard_guide_gen_select() As String
            Get
                Return ResourceManager.GetString("wizard_guide_gen_select", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dropdown_button() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("dropdown_button", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
