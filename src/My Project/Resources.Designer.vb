Namespace My.Resources

    ''' <summary>The library's resources, from My Project/Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private _resourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _resourceManager Is Nothing Then
                    _resourceManager = New Global.System.Resources.ResourceManager("Logic.Resources", GetType(Resources).Assembly)
                End If
                Return _resourceManager
            End Get
        End Property

        ''' <summary>The warning picture of the detached-processes window.</summary>
        Friend ReadOnly Property warning As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("warning"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module

End Namespace
