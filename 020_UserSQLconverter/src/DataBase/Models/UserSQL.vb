' Entity Framework entity whose composite key is SQL_Hash followed by UserID, in column order.
' Setting HostName also writes its TypeToString text into HostName_Store, so the two stay in step
' on every assignment.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity
Imports User_SQL_converter.TB.Controls.WPF


Namespace DataBase.Models

    <Table(DatabaseTableNames.UserSQL)>
    Public Class UserSQL

        <Key>
        <Column(Order:=0)>
        Public Property SQL_Hash As String

        <Key>
        <Column(Order:=1)>
        Public Property UserID As Long = 0


#Region "Properties"

        <NotMapped>
        Private Property _HostName As String

        Public Property HostName As String
            Get
                Return Me._HostName
            End Get
            Set(Value As String)
                Me._HostName = Value
                ' A Nothing host name is stored as the empty string. Any other string is copied
                ' unchanged by the String case of TypeToString.
                Me.HostName_Store = modControls.TypeToString(Me._HostName)
            End Set
        End Property

        Public Property HostName_Store As String

#End Region

    End Class

End Namespace
