' Holds one event entry for data binding: a plugin key, a raw title, a translated title and a
' value string. Each setter raises PropertyChanged only when the value actually changes. Setting
' Title also derives TitleTranslated through the application's language lookup, so callers only
' need to set Title.
Imports System.ComponentModel

Public Class clsEventItem
  Implements INotifyPropertyChanged
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Protected Sub RaisePropertyChanged(name As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
  End Sub

  Private _PluginKey As String = ""
  Public Property PluginKey As String
    Get
      Return _PluginKey
    End Get
    Set(value As String)
      ' Unchanged values exit early, so bindings receive no redundant notifications.
      If _PluginKey = value Then Exit Property
      _PluginKey = value
      RaisePropertyChanged("PluginKey")
    End Set
  End Property

  Private _Title As String = ""
  Public Property Title As String
    Get
      Return _Title
    End Get
    Set(value As String)
      If _Title = value Then Exit Property
      _Title = value
      Try
        Dim sTitleTranslated As String = ""
        ' The lookup key is the fixed prefix plus the raw title; if the word is not found or the
        ' lookup throws, the raw title is shown instead.
        If Application.cStatic.Language.GetWord("DSP-Wizard.Properties.#EVENT#" & _Title, sTitleTranslated, True) = True Then
          TitleTranslated = sTitleTranslated
        Else
          TitleTranslated = _Title
        End If
      Catch ex As Exception
        TitleTranslated = _Title
      End Try
      ' Title is announced after TitleTranslated, which has already raised its own notification.
      RaisePropertyChanged("Title")
    End Set
  End Property

  Private _TitleTranslated As String = ""
  Public Property TitleTranslated As String
    Get
      Return _TitleTranslated
    End Get
    Set(value As String)
      If _TitleTranslated = value Then Exit Property
      _TitleTranslated = value
      RaisePropertyChanged("TitleTranslated")
    End Set
  End Property

  Private _ValueString As String = ""
  Public Property ValueString As String
    Get
      Return _ValueString
    End Get
    Set(value As String)
      If _ValueString = value Then Exit Property
      _ValueString = value
      RaisePropertyChanged("ValueString")
    End Set
  End Property

End Class
