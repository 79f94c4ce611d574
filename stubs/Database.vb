' Stand-in for the maker's database library (TorneRel.Libraries.Database and OnlineAsset.Libraries.Database),
' which is not here: a small working replacement that hands on to MySql.Data against MariaDB.
Imports MySql.Data.MySqlClient

Namespace TorneRel.Libraries.Database

    Public Class MySQLConnector
        Implements IDisposable

        Public ReadOnly Username As String
        Public ReadOnly Password As String
        Public ReadOnly Host As String

        Public Sub New(ByVal strUsername As String, ByVal strPassword As String, ByVal strHost As String)
            Username = strUsername
            Password = strPassword
            Host = strHost
        End Sub

        Friend Function Open(ByVal strDbName As String) As MySqlConnection
            Dim con As New MySqlConnection("Server=" & Host & ";Uid=" & Username & ";Pwd=" & Password & ";Database=" & strDbName & ";Allow User Variables=True")
            con.Open()
            Return con
        End Function

        ''' <summary>Runs a query and returns its rows, or Nothing when it fails.</summary>
        Public Function ExecuteToDataTable(ByVal strDbName As String, ByVal strSql As String) As DataTable
            Try
                Using con As MySqlConnection = Open(strDbName), adapter As New MySqlDataAdapter(strSql, con)
                    Dim dt As New DataTable()
                    adapter.Fill(dt)
                    Return dt
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("ExecuteToDataTable: " & ex.Message & " :: " & strSql)
                Return Nothing
            End Try
        End Function

        ''' <summary>Runs a statement and returns the rows it touched, or -1 when it fails.</summary>
        Public Function ExecuteNoQuery(ByVal strDbName As String, ByVal strSql As String) As Integer
            Try
                Using con As MySqlConnection = Open(strDbName), cmd As New MySqlCommand(strSql, con)
                    Return cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Console.Error.WriteLine("ExecuteNoQuery: " & ex.Message & " :: " & strSql)
                Return -1
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Shared Widening Operator CType(ByVal con As MySQLConnector) As OnlineAsset.Libraries.Database.MySQLConnector
            Return If(con Is Nothing, Nothing, New OnlineAsset.Libraries.Database.MySQLConnector(con.Username, con.Password, con.Host))
        End Operator
    End Class

    Public Class MySQL
        Inherits MySQLConnector

        Public Sub New(ByVal strUsername As String, ByVal strPassword As String, ByVal strHost As String)
            MyBase.New(strUsername, strPassword, strHost)
        End Sub
    End Class

End Namespace

Namespace OnlineAsset.Libraries.Database

    ''' <summary>The same library under its other name; converts to and from the first.</summary>
    Public Class MySQLConnector
        Implements IDisposable

        Private ReadOnly _con As TorneRel.Libraries.Database.MySQLConnector

        Public Sub New(ByVal strUsername As String, ByVal strPassword As String, ByVal strHost As String)
            _con = New TorneRel.Libraries.Database.MySQLConnector(strUsername, strPassword, strHost)
        End Sub

        Public Function ExecuteToDataTable(ByVal strDbName As String, ByVal strSql As String) As DataTable
            Return _con.ExecuteToDataTable(strDbName, strSql)
        End Function

        Public Function ExecuteNoQuery(ByVal strDbName As String, ByVal strSql As String) As Integer
            Return _con.ExecuteNoQuery(strDbName, strSql)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Shared Widening Operator CType(ByVal con As MySQLConnector) As TorneRel.Libraries.Database.MySQLConnector
            Return If(con Is Nothing, Nothing, con._con)
        End Operator
    End Class

End Namespace
