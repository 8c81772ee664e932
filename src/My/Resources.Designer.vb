Option Strict On
Option Explicit On


Namespace My.Resources
    
    'This module holds the resources of My/Resources.resx.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CPWDownload.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property
        
        Friend ReadOnly Property progress_bar() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("progress_bar"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
