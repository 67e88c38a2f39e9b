' Extends the base plugin for image-processing plugins by holding a clsImageInfo that describes
' generated images. Replacing ImageInfo raises PropertyChanged as "Guid:ImageInfo", and errors
' reported by the held object are passed on as a "Main"/"Error" message.
Namespace TB.Projects.PluginManager
    Public Class clsDspTemplate : Inherits clsBaseTemplate : Implements IDsp
        ''' <summary>
        ''' Objekt, das die Bilderzeugung dokumentiert (Bilddatenanzahl und andere Images)
        ''' </summary>
        ''' <remarks>Nur zum Bezug von Bilddaten!</remarks>
        Protected WithEvents _ImageInfo As clsImageInfo
        Public Overridable Property ImageInfo As clsImageInfo Implements IDsp.ImageInfo
            Get
                Return _ImageInfo
            End Get
            Set(value As clsImageInfo)
                ' WithEvents rewires the OnError handler to the new object; the event fires even
                ' for the same instance.
                _ImageInfo = value
                OnPropertyChanged(MyBase.Guid, "ImageInfo")
            End Set
        End Property
        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overridable Sub _ImageInfo_OnError(sender As clsImageInfo, ex As Exception) Handles _ImageInfo.OnError
            ' Forwards the exception as Param2, so receivers see command "Main", Param1 "Error".
            OnSendMessage(Me, "Main", "Error", ex, Nothing)
        End Sub
    End Class
End Namespace
