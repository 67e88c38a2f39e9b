''' <summary>
''' Entity class for one user row with name, contact, password text, permission and activity flags,
''' language, and creation and change dates. Every value-type field except the Id key is nullable,
''' so missing database values map to Nothing. The three Location_Id fields each hold a nullable
''' integer for a private, an office and an advanced location.
''' </summary>
Public Class fUserSets

  Public Property Nickname As String
  Public Property FirstName As String
  Public Property LastName As String
  Public Property Company As String
  Public Property Phone As String
  Public Property Email As String
  Public Property DateCreated As Global.System.Nullable(Of Date)
  Public Property Permission As Global.System.Nullable(Of Integer)
  Public Property Active As Global.System.Nullable(Of Boolean)
  Public Property ActiveAdmin As Global.System.Nullable(Of Boolean)
  Public Property Password As String
  Public Property Categories As String
  Public Property DateModified As Global.System.Nullable(Of Date)
  Public Property Sex As Global.System.Nullable(Of Integer)
  Public Property Language As String
  Public Property Id As Integer
  Public Property Location_IdPrivate As Global.System.Nullable(Of Integer)
  Public Property Location_IdOffice As Global.System.Nullable(Of Integer)
  Public Property Location_IdAdvanced As Global.System.Nullable(Of Integer)

End Class
