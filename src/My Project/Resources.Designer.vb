Namespace My.Resources

    ''' <summary>
    ''' The project's resources: the tray icons that Mainserver.ChangICon cycles.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("GALROVIK.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Traffic_Light1() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Traffic_Light1"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Traffic_Light2() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Traffic_Light2"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Traffic_Light3() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Traffic_Light3"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
