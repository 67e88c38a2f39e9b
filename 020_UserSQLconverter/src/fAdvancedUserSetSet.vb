' Entity class for one advanced user row, holding optional profile, contact, image-string and
' payment text. Id is the non-nullable key, while User_Id is a nullable integer, so a row may
' carry no user link.
Imports System.Data.Entity

Public Class fAdvancedUserSetSet

  Public Property Birthday As Global.System.Nullable(Of Date)
  Public Property Website As String
  Public Property InstantMessenger As String
  Public Property UserNote As String
  Public Property BitmapDataString1 As String
  Public Property BitmapDataString2 As String
  Public Property BitmapDataString3 As String
  Public Property Id As Integer
  Public Property Facebook As String
  Public Property Skype As String
  Public Property CreditCard As String
  Public Property BankInfo As String
  Public Property User_Id As Global.System.Nullable(Of Integer)

End Class
