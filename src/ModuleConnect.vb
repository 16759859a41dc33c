Imports System.Configuration
Imports System.Data.Common
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient

Module ModuleConnect

    ' Each DBConnect puts a new connection, built from its setting in Web.config, into cn and opens it.
    Private Function OpenConnection(Of T As {DbConnection, New})(ByVal name As String, ByRef cn As T) As Boolean
        ' A setting name missing from Web.config makes ConnectionStrings(name) return Nothing, so
        ' reading ConnectionString throws. That, a malformed string or a failed Open all end in
        ' the Catch and reach the caller only as False, with no error detail.
        Try
            ' cn is replaced before the setting is read, so after a failure the caller's variable
            ' holds a new connection that is not open, not the one it passed in.
            cn = New T
            cn.ConnectionString = ConfigurationManager.ConnectionStrings(name).ConnectionString
            cn.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function DBConnect1(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnect1", cn)
    End Function

    Public Function DBConnect3(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnect3", cn)
    End Function

    Public Function DBConnect6(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnect6", cn)
    End Function

    Public Function DBConnect7(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnect7", cn)
    End Function

    Public Function DBConnect20(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnect20", cn)
    End Function

    Public Function DBConnectPhoto(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("DBConnectPhoto", cn)
    End Function

    ''' <summary>
    ''' cn is a SqlConnection, so the MysqlDBConnect setting is opened with SqlClient; only
    ''' MySqlDBConnectMysql goes through MySqlConnection.
    ''' </summary>
    Public Function MysqlDBConnect(ByRef cn As SqlConnection) As Boolean
        Return OpenConnection("MysqlDBConnect", cn)
    End Function

    Public Function MySqlDBConnectMysql(ByRef cn As MySqlConnection) As Boolean
        Return OpenConnection("MySqlDBConnectMysql", cn)
    End Function

    ''' <summary>
    ''' Unlike the DBConnect functions, this returns the connection unopened and catches nothing, so
    ''' the caller must open and dispose it.
    ''' </summary>
    Public Function MyCon1() As SqlConnection
        Return New SqlConnection(ConfigurationManager.ConnectionStrings("DBConnect1").ConnectionString)
    End Function

    ''' <summary>
    ''' Close leaves cn assigned so it can be reopened. Closing an already closed connection does
    ''' nothing, while a cn of Nothing throws.
    ''' </summary>
    Public Sub DBdisConnect1(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

    Public Sub DBdisConnect3(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

    Public Sub DBdisConnect6(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

    Public Sub DBdisConnect7(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

    Public Sub DBdisConnect20(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

    Public Sub DBdisConnectPhoto(ByRef cn As SqlConnection)
        cn.Close()
    End Sub

End Module
