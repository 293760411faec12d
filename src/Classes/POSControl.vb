Namespace POSMySQL.POSControl

    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' The caller owns the opened connection and is responsible for closing it.
            Dim cnn As New MySqlConnection(ConfigurationManager.ConnectionStrings("Inventory").ConnectionString)
            cnn.Open()
            Return cnn
        End Function

        ' Values are passed as the parameters @p0, @p1, ... of the statement.
        Private Function NewCommand(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, cnn)
            ' Values bind by position: the first becomes @p0, the second @p1, and so on. A
            ' statement may therefore reuse one marker, as in WHERE @p0 <> 0 AND d.DocumentRefID =
            ' @p0.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Function List(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim dt As New DataTable
            Using da As New MySqlDataAdapter(NewCommand(sql, cnn, values))
                da.Fill(dt)
            End Using
            Return dt
        End Function

        Public Function Execute(ByVal sql As String, ByVal cnn As MySqlConnection, ByVal ParamArray values() As Object) As Integer
            ' Returns the number of affected rows, and the document module treats 0 as a refused
            ' insert or update.
            Return NewCommand(sql, cnn, values).ExecuteNonQuery()
        End Function
    End Class

    Public Class FormatClass
        ''' <summary>
        ''' With these defaults 1234.5 displays as 1,234.50.
        ''' </summary>
        Public MaterialQtyFormat As String = "#,##0.00"
        Public CurrencyFormat As String = "#,##0.00"
    End Class

    Public Class UtilityFunction
        Public Sub FormatParam(ByVal formatObject As FormatClass, ByVal langID As Integer, ByVal cnn As MySqlConnection)
            Dim dt As DataTable = New CDBUtil().List("SELECT MaterialQtyFormat, CurrencyFormat FROM property", cnn)
            ' Both formats keep their defaults when the property table has no row.
            If dt.Rows.Count > 0 Then
                formatObject.MaterialQtyFormat = dt.Rows(0)("MaterialQtyFormat")
                formatObject.CurrencyFormat = dt.Rows(0)("CurrencyFormat")
            End If
        End Sub
    End Class

End Namespace
