' Stand-in for the maker's shared library (melralin.solutions), which cannot be had here.
' It holds only the members that XAPI calls, over System.Data.SqlClient.
Namespace melralin.solutions.swdbhelper

    Public Class dbHelper

        ''' <summary>Opens its own connection, runs the command and closes the connection.</summary>
        Public Shared Function ExecuteNonQuery(ByVal Connection As String, ByVal CommandType As CommandType, ByVal CommandText As String, _
                                               ByVal ParamArray Parameters() As SqlParameter) As Integer
            Using oConnection As New SqlConnection(Connection)
                oConnection.Open()
                Return CreateCommand(oConnection, CommandType, CommandText, Parameters).ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The connection closes when the caller closes the reader.</summary>
        Public Shared Function ExecuteReader(ByVal Connection As String, ByVal CommandType As CommandType, ByVal CommandText As String, _
                                             ByVal ParamArray Parameters() As SqlParameter) As SqlDataReader
            Dim oConnection As New SqlConnection(Connection)
            Try
                oConnection.Open()
                Return CreateCommand(oConnection, CommandType, CommandText, Parameters).ExecuteReader(CommandBehavior.CloseConnection)
            Catch
                oConnection.Close()
                Throw
            End Try
        End Function

        Private Shared Function CreateCommand(ByVal Connection As SqlConnection, ByVal CommandType As CommandType, ByVal CommandText As String, _
                                              ByVal Parameters() As SqlParameter) As SqlCommand
            Dim oCommand As New SqlCommand(CommandText, Connection)
            oCommand.CommandType = CommandType
            oCommand.Parameters.AddRange(Parameters)
            Return oCommand
        End Function

    End Class

End Namespace
