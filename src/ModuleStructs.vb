Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Net

Module ModuleStructs
    Public xxtrue As Boolean = False
    Public xxdated As Date
    Public vexp2 As Date
    ''' <summary>
    ''' OpenLocalConnection replaces this instance with a new one, so any earlier reference to the
    ''' old object is not opened.
    ''' </summary>
    Public cnLocal As New ADODB.Connection

    Public Sub OpenLocalConnection()
        cnLocal = New ADODB.ConnectionClass
        cnLocal.CursorLocation = 3
        ' In ADO a CommandTimeout of zero lets commands run without a time limit.
        cnLocal.CommandTimeout = 0
        ' The connection string comes from the "ADODB" entry in the application's
        ' connectionStrings configuration.
        cnLocal.ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("ADODB").ConnectionString

        cnLocal.Open()

    End Sub
#Region "OTHERS"

    Structure petcstruct
        Dim etcno As Integer
        Dim etcname As String
        Dim etcaddress As String
        Dim authnumber As String
        Dim authdtfrom As Date
        Dim authdtto As Date
    End Structure
    ''' <summary>
    ''' CheckLoginSession fills this structure from a loginsession row. appversionid is a String,
    ''' although the column it receives is an integer.
    ''' </summary>
    Structure sessionstruct
        Dim etcno As Integer
        Dim pcid As Integer
        Dim username As String
        Dim usersession As String
        Dim ipaddress As String
        Dim appversionid As String
        Dim logintimestamp As Date
    End Structure
    ''' <summary>
    ''' Gives every field a defined value: zero, empty strings, and 1900/01/01 for both dates.
    ''' </summary>
    Function petcstructinit() As petcstruct
        Dim p As petcstruct

        p.etcno = 0
        p.etcname = ""
        p.etcaddress = ""
        p.authnumber = ""
        p.authdtfrom = "1900/01/01"
        p.authdtto = "1900/01/01"

        Return p
    End Function
    ''' <summary>
    ''' Returns the defaults a caller should pass to CheckLoginSession, which leaves them unchanged
    ''' when no session is found.
    ''' </summary>
    Function sessionstructinit() As sessionstruct
        Dim p As sessionstruct

        p.etcno = 0
        p.pcid = 0
        p.username = ""
        p.usersession = ""
        p.ipaddress = ""
        ' The integer 0 is converted into the String field.
        p.appversionid = 0
        p.logintimestamp = "1900/01/01"

        Return p
    End Function
#End Region


End Module
