Imports System.Data.Sql
Imports System.Configuration
Public Class UtilityClass
    ' UtilityClass - Provide common functions needed throughout project.

    ' Public interface to UtilityClass

    ' Return the default database connection string
    Private Shared _dbConnectionString As String = ConfigurationSettings.AppSettings.Item("GeoCodingConnectionString").ToString
    ''' <summary>
    ''' Read once when the class is first used. If the config key is absent, that first use fails.
    ''' </summary>
    Public Shared ReadOnly Property DbConnectionString() As String
        Get
            Return _dbConnectionString
        End Get
    End Property

    ' Private implementation
    'Singleton database interface
    Private Shared FInstance As UtilityClass = Nothing
    ''' <summary>
    ''' The constructor is private so only Instance can create the object.
    ''' </summary>
    Private Sub New()
    End Sub
    'Create/get the singleton database interface
    Public Shared ReadOnly Property Instance() As Object
        Get
            If FInstance Is Nothing Then
                FInstance = New UtilityClass
            End If
            Return FInstance
        End Get
    End Property

    ' Execute SQL and return selected rows in a DataTable.
    Public Shared Function GetSqlData(ByVal sqlQuery As String) As System.Data.DataTable
        ' Loads the entire result set into memory before returning.
        Dim ds As Data.DataSet = New Data.DataSet
        Dim cmdSql As Data.SqlClient.SqlCommand =
            New Data.SqlClient.SqlCommand(sqlQuery,
                                          New Data.SqlClient.SqlConnection(DbConnectionString))
        cmdSql.Connection.Open()
        Try
            ds.Tables.Add("DataSet")
            ' CloseConnection closes the connection when Load finishes with the reader, so the Close
            ' below has nothing left to close unless the query failed.
            ds.Tables.Item("DataSet").Load(cmdSql.ExecuteReader(CommandBehavior.CloseConnection))
        Finally
            cmdSql.Connection.Close()
        End Try
        Return (ds.Tables.Item("DataSet"))
    End Function

End Class
