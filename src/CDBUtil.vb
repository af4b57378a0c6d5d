Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Opens and returns a connection to the database named by the POSDatabase connection
        ''' string of Web.config.
        ''' </summary>
        Public Function EstablishConnection() As MySql.Data.MySqlClient.MySqlConnection
            Dim objCnn As New MySql.Data.MySqlClient.MySqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("POSDatabase").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

    End Class

End Namespace
