''' <summary>
''' The maker's database helper, imported as melralin.solutions.swdbhelper: runs one command on an
''' open connection.
''' </summary>
Namespace Global.melralin.solutions.swdbhelper

    Public Class dbHelper

        Public Shared Function ExecuteReader(ByVal connection As SqlConnection, ByVal commandType As CommandType, _
                                             ByVal commandText As String) As SqlDataReader
            ' The command is left to the reader, which comes back open; the caller must close it,
            ' since without MARS the connection takes no other command until then.
            Dim cmd As New SqlCommand(commandText, connection)
            cmd.CommandType = commandType
            Return cmd.ExecuteReader()
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal commandType As CommandType, _
                                               ByVal commandText As String) As Integer
            Using cmd As New SqlCommand(commandText, connection)
                cmd.CommandType = commandType
                ' The count of rows affected goes back to the caller, and Using disposes the
                ' command even when the statement throws.
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
