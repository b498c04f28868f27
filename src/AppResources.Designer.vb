Option Strict On
Option Explicit On

'''<summary>
'''  A strongly-typed resource module, for looking up localized strings, etc.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Module AppResources

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Returns the cached ResourceManager instance used by this module.
    '''</summary>
    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringTable.GetString(-1707686607), GetType(AppResources).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    '''<summary>
    '''  Returns the culture used for all resource lookups in this module.
    '''</summary>
    Friend Function GetResourceCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    '''<summary>
    '''  Overrides the current thread's CurrentUICulture for all
    '''  resource lookups using this strongly typed resource module.
    '''</summary>
    Friend Sub SetResourceCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetSplashImage() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(-1707686581), resourceCulture)
        Return CType(obj, System.Drawing.Bitmap)
    End Function

    '''<summary>
    '''  Looks up a localized resource of type System.Drawing.Bitmap.
    '''</summary>
    Friend Function GetLogoImage() As System.Drawing.Bitmap
        Dim obj As Object = GetResourceManager().GetObject(StringTable.GetString(-1707686586), resourceCulture)
        Return CType(obj, System.Drawing.Bitmap)
    End Function

End Module
