''' <summary>
''' Values read once from the program's configuration.
''' </summary>
Public Class clsStaticParameter
    ''' <summary>
    ''' The main database's connection string, the DbConnectionStringMain entry of App.config.
    ''' </summary>
    Public Shared DbConnectionStringMain As String = ConfigurationManager.ConnectionStrings("DbConnectionStringMain").ConnectionString
End Class
