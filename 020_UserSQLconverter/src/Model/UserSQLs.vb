' Observable collection of UserSQL entities that raises change notifications as items are added or
' removed.
Imports System.Collections.ObjectModel
Imports User_SQL_converter.DataBase.Models

Namespace Model

    Public Class UserSQLs
        Inherits ObservableCollection(Of UserSQL)

    End Class

End Namespace
