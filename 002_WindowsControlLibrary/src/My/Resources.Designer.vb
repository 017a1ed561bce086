Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WindowsControlLibrary.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property appError() As String
            Get
                Return ResourceManager.GetString("appError")
            End Get
        End Property

        Friend ReadOnly Property play() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream("WindowsControlLibrary.play.png"))
            End Get
        End Property
    End Module
End Namespace
