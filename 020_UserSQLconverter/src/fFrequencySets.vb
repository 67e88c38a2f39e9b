''' <summary>
''' Entity class for one frequency entry: a settings string, count, date, rating and comment, with a
''' nullable Id_User beside the integer Id key.
''' </summary>
Public Class fFrequencySets

  Public Property Id As Integer
  Public Property SettingsString As String
  Public Property FrequencyCount As Global.System.Nullable(Of Integer)
  Public Property [Date] As Global.System.Nullable(Of Date)
  Public Property Id_User As Global.System.Nullable(Of Integer)
  Public Property Comment As String
  Public Property RatingPercent As Global.System.Nullable(Of Integer)

End Class
