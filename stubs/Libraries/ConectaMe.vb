' Stand-in for the outside ConectaMe library: SqlClient connection strings and update queries.
Imports System.Data.SqlClient

Namespace ConectaMe

    Public Class ConectaMe

        Public Function ConnectStrSQL2000(ByVal Ip As String, ByVal DataBase As String, ByVal User As String, ByVal Pass As String) As String
            Return ConnectStr(Ip, DataBase, User, Pass)
        End Function

        Public Function ConnectStrSQL2005(ByVal Ip As String, ByVal DataBase As String, ByVal User As String, ByVal Pass As String) As String
            Return ConnectStr(Ip, DataBase, User, Pass)
        End Function

        Private Function ConnectStr(ByVal Ip As String, ByVal DataBase As String, ByVal User As String, ByVal Pass As String) As String
            Dim Builder As New SqlConnectionStringBuilder()
            Builder.DataSource = Ip
            Builder.InitialCatalog = DataBase
            Builder.UserID = User
            Builder.Password = Pass
            Return Builder.ConnectionString
        End Function

        ''' <summary>
        ''' Runs Query and returns the rows affected, or -1 when it fails. Every caller passes 1 as
        ''' Mode; what other values meant is not known, so it is not used.
        ''' </summary>
        Public Function UpdateQuery(ByVal ConnectionString As String, ByVal Mode As Integer, ByVal Query As String) As Integer
            Try
                Using Connection As New SqlConnection(ConnectionString)
                    Connection.Open()
                    Return New SqlCommand(Query, Connection).ExecuteNonQuery()
                End Using
            Catch
                Return -1
            End Try
        End Function

    End Class

End Namespace
