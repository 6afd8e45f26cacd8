Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("BranoLix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property CalveTraLogo640() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CalveTraLogo640"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LordaliaLogoSharp640() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LordaliaLogoSharp640"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
