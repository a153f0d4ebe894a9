Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("easytranscript_Installer.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property et_logoS() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("et_logoS"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property success() As String
            Get
                Return ResourceManager.GetString("success")
            End Get
        End Property

        Friend ReadOnly Property error_no_connection() As String
            Get
                Return ResourceManager.GetString("error_no_connection")
            End Get
        End Property

        Friend ReadOnly Property warning_java() As String
            Get
                Return ResourceManager.GetString("warning_java")
            End Get
        End Property

        Friend ReadOnly Property error_installation_failed() As String
            Get
                Return ResourceManager.GetString("error_installation_failed")
            End Get
        End Property
    End Module
End Namespace
