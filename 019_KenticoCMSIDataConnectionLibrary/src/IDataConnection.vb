' Declares a contract for a database connection that wraps a native connection, runs queries into
' a DataSet and manages its own transactions.
Imports Kentico.CMS.MetadataEngine

Public Interface IDataConnection
    Property NativeConnection() As IDbConnection
    Property ConnectionString() As String
    ''' <summary>
    ''' Query parameters are passed as a two-dimensional object array.
    ''' </summary>
    Function ExecuteQuery(ByVal QueryText As String, ByVal QueryParams(,) As Object, ByVal QueryType As MetadataQueryTypeEnum) As DataSet
    Function IsOpen() As Boolean
    Sub Open()
    Sub Close()

    'transaction related
    Sub BeginTransaction()
    Sub CommitTransaction()
    Sub RollbackTransaction()
    Function IsTransaction() As Boolean

    Function GetBlobType() As Object

End Interface
