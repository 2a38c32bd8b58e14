Imports System.Data.Common

Namespace Global.ConnectorManager
    'Oggetti ADO.NET del provider per tipo di database
    Public Class ConnectorObjectManager

        ''' <summary>
        ''' Only MSSqlServer has a provider: it maps to the shared SqlClientFactory instance. Any
        ''' other DataBaseType throws NotSupportedException, so each Get*Object method below throws
        ''' for it too.
        ''' </summary>
        Private Shared Function GetFactory(ByVal typeConn As Global.General.General.DataBaseType) As DbProviderFactory
            Select Case typeConn
                Case Global.General.General.DataBaseType.MSSqlServer
                    Return System.Data.SqlClient.SqlClientFactory.Instance
                Case Else
                    Throw New NotSupportedException("DataBaseType " & typeConn.ToString & " senza provider")
            End Select
        End Function

        ''' <summary>
        ''' Returns a new, closed connection from the provider factory with no connection string set
        ''' here; the caller must set one before opening it.
        ''' </summary>
        Public Shared Function GetConnectionObject(ByVal path As String, ByVal typeConn As Global.General.General.DataBaseType) As DbConnection
            Return GetFactory(typeConn).CreateConnection()
        End Function

        ''' <summary>
        ''' The command comes back with no connection and no command text attached.
        ''' </summary>
        Public Shared Function GetCommandObject(ByVal path As String, ByVal typeConn As Global.General.General.DataBaseType) As DbCommand
            Return GetFactory(typeConn).CreateCommand()
        End Function

        ''' <summary>
        ''' The adapter comes back with none of its select, insert, update or delete commands set.
        ''' </summary>
        Public Shared Function GetDataAdapterObject(ByVal path As String, ByVal typeConn As Global.General.General.DataBaseType) As DbDataAdapter
            Return GetFactory(typeConn).CreateDataAdapter()
        End Function

    End Class
End Namespace
