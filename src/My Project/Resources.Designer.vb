Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("swissPhoneUpdate.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property logo_white() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo_white"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property _all_repositories_unavailable() As String
            Get
                Return ResourceManager.GetString("_all_repositories_unavailable")
            End Get
        End Property

        Friend ReadOnly Property _critical_error() As String
            Get
                Return ResourceManager.GetString("_critical_error")
            End Get
        End Property

        Friend ReadOnly Property _cannot_create_dir() As String
            Get
                Return ResourceManager.GetString("_cannot_create_dir")
            End Get
        End Property

        Friend ReadOnly Property _require_admin() As String
            Get
                Return ResourceManager.GetString("_require_admin")
            End Get
        End Property

        Friend ReadOnly Property _high_privileges_required() As String
            Get
                Return ResourceManager.GetString("_high_privileges_required")
            End Get
        End Property

        Friend ReadOnly Property _failed() As String
            Get
                Return ResourceManager.GetString("_failed")
            End Get
        End Property

        Friend ReadOnly Property _downloading() As String
            Get
                Return ResourceManager.GetString("_downloading")
            End Get
        End Property

        Friend ReadOnly Property _of() As String
            Get
                Return ResourceManager.GetString("_of")
            End Get
        End Property

        Friend ReadOnly Property _downloaded() As String
            Get
                Return ResourceManager.GetString("_downloaded")
            End Get
        End Property
    End Module
End Namespace
