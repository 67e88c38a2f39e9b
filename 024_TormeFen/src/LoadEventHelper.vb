' Relays two requests as events: loading a collection of frequency sets, with its flag passed
' along unchanged, and a photo change. Each On method only raises its event to the subscribers.
Imports FrequencyInterfaceLibrary

Public Class LoadEventHelper
    Public Event SettingLoadRequest(items As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet), WasASolratix As Boolean)
    Public Sub OnSettingLoadRequest(items As System.Collections.ObjectModel.ObservableCollection(Of FrequencyInterfaceLibrary.FrequencySet), WasASolratix As Boolean)
        RaiseEvent SettingLoadRequest(items, WasASolratix)
    End Sub
    Public Event PhotoChangedRequest()
    Public Sub OnPhotoChangedRequest()
        RaiseEvent PhotoChangedRequest()
    End Sub
End Class
