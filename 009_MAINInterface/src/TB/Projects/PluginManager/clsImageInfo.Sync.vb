Namespace TB.Projects.PluginManager
  Partial Public Class clsImageInfo
    ''' <summary>
    ''' Under the internal lock: where no bitmap is held but a size is known, an empty bitmap of that
    ''' size is created, so drawing on the image always has a target.
    ''' </summary>
    Private Sub CheckEmptyImageWithSync()
      LockInternal()
      If _Image Is Nothing AndAlso ImageSize.Width > 0 AndAlso ImageSize.Height > 0 Then
        _Image = New Bitmap(ImageSize.Width, ImageSize.Height)
        UpdateImageInfosWithoutSync()
      End If
      UnlockInternal()
    End Sub
  End Class
End Namespace
