' Database-first Entity Framework context over four entity sets. It reads model and store from the
' UserManagerEntities connection entry, and throwing in OnModelCreating stops Code First from
' building its own model.
Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Public Class UserManagerEntities
    Inherits DbContext

  Public Sub New()
    MyBase.New("name=UserManagerEntities")
  End Sub

  Protected Overrides Sub OnModelCreating(ByVal modelBuilder As DbModelBuilder)
    Throw New UnintentionalCodeFirstException()
  End Sub

  Public Property fAdvancedUserSetSet As DbSet(Of fAdvancedUserSetSet)

  Public Property fFrequencySets As DbSet(Of fFrequencySets)

  Public Property fLocationSets As DbSet(Of fLocationSets)

  Public Property fUserSets As DbSet(Of fUserSets)
End Class
