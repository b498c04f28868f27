Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource module, for looking up localized strings, etc.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this module.
        '''</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("StorageSpacesRecovery.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property InvalidProductKeyTitle() As String
            Get
                Return ResourceManager.GetString("InvalidProductKeyTitle")
            End Get
        End Property

        Friend ReadOnly Property PleaseEnterProductKeyStr() As String
            Get
                Return ResourceManager.GetString("PleaseEnterProductKeyStr")
            End Get
        End Property

        Friend ReadOnly Property YouAreTryingToEnterAProKeyStr() As String
            Get
                Return ResourceManager.GetString("YouAreTryingToEnterAProKeyStr")
            End Get
        End Property

    End Module

End Namespace
