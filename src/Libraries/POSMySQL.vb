Namespace POSMySQL.POSControl

    ''' <summary>
    ''' Callers own each connection: List and Execute use the one passed in and never close it,
    ''' while EstablishConnection hands back an already open one for the caller to close.
    ''' </summary>
    Public Class CDBUtil

        ' Opens the connection named Inventory in web.config.
        Public Function EstablishConnection() As MySqlConnection
            ' A missing Inventory entry makes ConnectionStrings return Nothing, so reading
            ' ConnectionString then throws.
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("Inventory").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ' Runs a query; values are bound in order as @p0, @p1, ...
        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using adapter As New MySqlDataAdapter(Command(sql, cnn, values))
                adapter.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function Execute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            Using cmd As MySqlCommand = Command(sql, cnn, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Function Command(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                ' Names follow position, so values (5, "x") bind as @p0 = 5 and @p1 = "x"; with no
                ' values the loop does nothing and the SQL must carry no parameters.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function
    End Class

    Public Class FormatClass
        Public QtyFormat As String = "N2"
        Public MaterialQtyFormat As String = "N2"
    End Class

End Namespace
