' Stand-in for ADODB (COM, not to be had here): only the members that the service calls.
' It does the real work through System.Data.SqlClient.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockPessimistic = 2
    End Enum

    Public Class Connection
        ''' <summary>
        ''' These two are only stored in this stub, whereas ADODB applies them to cursors and
        ''' commands.
        ''' </summary>
        Public CursorLocation As Integer
        Public CommandTimeout As Integer
        Public ConnectionString As String = ""
        Friend SqlConnection As SqlConnection

        ' Turns the OLE DB string (PROVIDER, SERVER, UID, PWD, DATABASE) into a SqlClient one and opens it.
        Public Sub Open()
            Dim parts As New List(Of String)
            ' Only SERVER, UID, PWD and DATABASE carry over here, so PROVIDER and every other
            ' keyword are dropped; ADODB uses them to pick and set up the provider.
            For Each item As String In ConnectionString.Split(";"c)
                Dim pair() As String = item.Split(New Char() {"="c}, 2)
                If pair.Length = 2 Then
                    Select Case pair(0).Trim.ToUpper
                        Case "SERVER" : parts.Add("Data Source=" & pair(1).Trim)
                        Case "UID" : parts.Add("User ID=" & pair(1).Trim)
                        Case "PWD" : parts.Add("Password=" & pair(1).Trim)
                        Case "DATABASE" : parts.Add("Initial Catalog=" & pair(1).Trim)
                    End Select
                End If
            Next
            SqlConnection = New SqlConnection(String.Join(";", parts))
            SqlConnection.Open()
        End Sub
    End Class

    Public Class ConnectionClass
        Inherits Connection
    End Class

    Public Class Field
        Private ReadOnly row As Dictionary(Of String, Object)
        Private ReadOnly name As String

        Friend Sub New(row As Dictionary(Of String, Object), name As String)
            Me.row = row
            Me.name = name
        End Sub

        Public Property Value As Object
            Get
                Return row(name)
            End Get
            Set(value As Object)
                row(name) = value
            End Set
        End Property
    End Class

    Public Class Recordset
        Private connection As Connection
        Private table As String
        Private rows As New DataTable
        Private newRow As Dictionary(Of String, Object)

        ' Runs the SELECT; AddNew/Fields/Update then insert into the table that it names.
        Public Sub Open(source As Object, activeConnection As Object, cursorType As CursorTypeEnum, lockType As LockTypeEnum)
            connection = activeConnection
            ' cursorType and lockType are ignored here and no lock is taken, unlike ADODB.
            table = Regex.Match(CStr(source), "\bFROM\s+(\w+)", RegexOptions.IgnoreCase).Groups(1).Value
            rows = New DataTable
            Dim adapter As New SqlDataAdapter(CStr(source), connection.SqlConnection)
            adapter.Fill(rows)
            adapter.Dispose()
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return rows.Rows.Count
            End Get
        End Property

        Public Sub AddNew()
            newRow = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public ReadOnly Property Fields(name As String) As Field
            Get
                ' Here Fields reaches only the row begun by AddNew, never the fetched records as
                ' in ADODB.
                Return New Field(newRow, name)
            End Get
        End Property

        Public Sub Update()
            Dim names As New List(Of String)(newRow.Keys)
            Dim sql As String = "INSERT INTO " & table & " (" & String.Join(",", names) & ") VALUES (@p" & String.Join(",@p", names) & ")"
            Dim cmd As New SqlCommand(sql, connection.SqlConnection)
            For Each name As String In names
                cmd.Parameters.AddWithValue("@p" & name, If(newRow(name), DBNull.Value))
            Next
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            newRow = Nothing
        End Sub
    End Class

    Public Class RecordsetClass
        Inherits Recordset
    End Class

End Namespace
