''' <summary>
''' Shared state of the wizard. This plugin has no Application.xaml, so this plain class holds the one
''' clsStatic that the plugin class, its window, its pages and SystemPlugin share.
''' </summary>
Public Class Application
    Public Shared cStatic As New clsStatic
End Class
