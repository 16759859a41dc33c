Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports ADODB
Imports MySql.Data.MySqlClient
Imports System.Reflection

<System.Web.Services.WebService(Name:="ITPETC Web Service", Namespace:="http://PETC/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Partial Public Class Service1
    Inherits System.Web.Services.WebService
    Dim cmd As SqlDataAdapter
    Dim ds As New DataSet
    Dim dt As New DataTable
    ''' <summary>
    ''' Scratch text shared by the whole instance. Several catch blocks store ex.Message here, and
    ''' the flag-reset updates store their affected-row counts here. MachineInfo returns whatever it
    ''' holds from its catch. Methods that declare their own local ret, such as ActivatePC and
    ''' WebLogin, hide this field and leave it untouched.
    ''' </summary>
    Dim ret As String = ""

    <WebMethod()> _
    Function GetWSVersion() As [String]
        Try
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Catch ex As System.Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Marks a station's library-update rows as delivered by setting swi_updated to 1. It is the
    ''' counterpart of GetTbLibrary, which hands out only rows whose swi_updated is still 0. A row
    ''' matches only when PETC_NO, lib_number and lib_Desc all agree, so a description that differs
    ''' even in spacing matches nothing and gives 0.
    ''' </summary>
    <WebMethod()> _
    Function UpdateTbLibrary(ByVal ETCNO As Integer, ByVal VlibNumber As String, ByVal vlibDesc As String) As Integer
        ' Stays 0 when the connection cannot be made, so a caller cannot tell a connection failure
        ' from a row that did not match.
        Dim ivalue As Integer = 0
        Try
            Dim vsql As String = ""
            Dim cnX As New SqlConnection
            If DBConnect1(cnX) Then
                ' ETCNO is an Integer, so its text in the quoted literal is only digits and an
                ' optional minus sign. The library number and description are bound as parameters.
                vsql = "UPDATE tbl_lib_updates " & _
                       " SET swi_updated = 1" & _
                       " WHERE PETC_NO='" & ETCNO & "' AND" & _
                       " lib_number = @lib_number and lib_Desc = @lib_Desc;"
                Dim sqlcmd As New SqlCommand(vsql, cnX)
                ' If(x, "") puts an empty string in place of Nothing so every parameter carries a
                ' value. A null argument therefore matches only rows whose column holds an empty
                ' string.
                sqlcmd.Parameters.AddWithValue("@lib_number", If(VlibNumber, ""))
                sqlcmd.Parameters.AddWithValue("@lib_Desc", If(vlibDesc, ""))
                ivalue = sqlcmd.ExecuteNonQuery()
                sqlcmd.Dispose()
                DBdisConnect1(cnX)
            End If
            ' Turns the affected-row count into a flag: 3 rows updated gives 1, 1 gives 1, and 0
            ' stays 0.
            If ivalue > 0 Then ivalue = 1

        Catch ex As Exception
            ' On an exception the current ivalue is returned. It is 0 unless the failure came
            ' after ExecuteNonQuery, in which case the raw row count comes back without being
            ' turned into a flag.
            Return ivalue
        End Try
        Return ivalue
    End Function

    ''' <summary>
    ''' Sets the same delivery flag as UpdateTbLibrary, but for a single row chosen by its RecID.
    ''' The result is 1 when at least one row changed. It is 0 when none did, when the connection
    ''' failed, or when an exception came before the update ran.
    ''' </summary>
    <WebMethod()> _
    Function UpdateLibraryTbl(ByVal RecordID As Integer) As Integer
        Dim ivalue As Integer = 0
        Try
            Dim vsql As String = ""
            Dim cnX As New SqlConnection
            If DBConnect1(cnX) Then
                vsql = "UPDATE tbl_lib_updates " & _
                       "SET swi_updated = 1"
                ' RecordID is an Integer, so the quoted literal holds only digits; for example, 42
                ' becomes WHERE RecID = '42'.
                vsql = vsql & " WHERE RecID = '" & RecordID & "';"
                Dim sqlcmd As New SqlCommand(vsql, cnX)
                ivalue = sqlcmd.ExecuteNonQuery()
                sqlcmd.Dispose()
                DBdisConnect1(cnX)
            End If
            If ivalue > 0 Then ivalue = 1

        Catch ex As Exception
            Return ivalue
        End Try
        Return ivalue
    End Function

    ''' <summary>
    ''' Looks up the pcid registered in petcpc for a hard-disk id and network-card id pair. It
    ''' returns that pcid when one is found, 0 when none matches or the connection cannot be made,
    ''' and -1 on any exception. ActivatePC calls it first and treats any result of 0 or below as
    ''' not yet activated.
    ''' </summary>
    <WebMethod()> _
    Function isPCActivated(ByVal ETCNO As Integer, ByVal harddiskid As String, ByVal networkcardid As String) As Integer

        Try
            Dim pcid As Integer = 0
            Dim cn As New SqlConnection

            If DBConnect1(cn) Then
                Dim s As String = "SELECT pcid FROM petcpc WHERE harddiskid=@harddiskid AND networkcardid=@networkcardid;"
                Dim dp As New SqlDataAdapter(s, cn)
                Dim ds As New DataSet

                ' Both hardware ids are trimmed here and in ActivatePC's INSERT, so lookups and
                ' stored values use the same trimmed form. A Nothing argument raises an exception
                ' at Trim and gives -1.
                dp.SelectCommand.Parameters.AddWithValue("@harddiskid", harddiskid.Trim())
                dp.SelectCommand.Parameters.AddWithValue("@networkcardid", networkcardid.Trim())
                dp.Fill(ds, "ActivatedPCs")

                ' ETCNO matters only when the same hardware pair is registered more than once. A
                ' single match is returned directly, whatever station it belongs to; several
                ' matches are narrowed to the caller's station.
                If ds.Tables("ActivatedPCs").Rows.Count = 1 Then
                    ' The column value is converted to Integer without an explicit cast, so a
                    ' DBNull pcid raises an exception and gives -1.
                    pcid = ds.Tables("ActivatedPCs").Rows(0).Item("pcid")
                ElseIf ds.Tables("ActivatedPCs").Rows.Count > 1 Then
                    Dim c As New SqlCommand("SELECT pcid FROM petcpc WHERE etcno=@etcno AND harddiskid=@harddiskid AND networkcardid=@networkcardid LIMIT 1;", cn)
                    Dim dr As SqlDataReader

                    c.Parameters.AddWithValue("@etcno", ETCNO)
                    c.Parameters.AddWithValue("@harddiskid", harddiskid.Trim())
                    c.Parameters.AddWithValue("@networkcardid", networkcardid.Trim())

                    dr = c.ExecuteReader()
                    ' Read runs before HasRows is checked. HasRows reports whether the result had
                    ' any rows, so when it is False pcid stays 0.
                    dr.Read()

                    If dr.HasRows Then
                        pcid = dr.Item("pcid")
                    End If

                    dr.Close()
                    c.Dispose()
                End If

                DBdisConnect1(cn)
            End If

            Return pcid
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Registers a PC for a station and returns a readable status text rather than a code. The
    ''' checks run in a fixed order: the server access gate, hardware not already registered, the
    ''' activation code's state, marking the code as used, and finally inserting the petcpc row.
    ''' Each refusal sets its own message and nothing later runs, so an already activated PC never
    ''' uses up an activation code.
    ''' </summary>
    <WebMethod()> _
    Function ActivatePC(ByVal etcno As Integer, ByVal harddiskid As String, ByVal networkcardid As String, ByVal activationcode As String, ByVal appkey As String, ByVal AppVer As String) As String

        Try
            ' The default outcome. The caller sees it when the connection for the INSERT fails or
            ' the INSERT affects no row.
            Dim ret As String = "Activation Not Successful."

            If IsAccessAllowed() Then
                ' isPCActivated returns -1 on an exception, and this test also treats -1 as not
                ' activated, so activation goes ahead when the lookup itself failed.
                If isPCActivated(etcno, harddiskid, networkcardid) <= 0 Then
                    Dim isused As Integer

                    ' The branches below read isActivationCodeUsed's result as 0 for a free code,
                    ' 1 for a used one and -1 for an unknown one. Any other value keeps the
                    ' default failure message.
                    isused = isActivationCodeUsed(activationcode)

                    If isused = 0 Then
                        ' The code is marked as used for this station before the petcpc row is
                        ' written. If the INSERT then fails, or its connection cannot be opened,
                        ' the code stays marked and the reply is the default failure text. Any
                        ' result other than 1 is reported as a code not yet issued.
                        If MarkActivationCodeUsed(activationcode, etcno) = 1 Then
                            Dim cn As New SqlConnection

                            If DBConnect1(cn) Then
                                Dim s As String = "INSERT INTO petcpc (etcno,harddiskid,networkcardid,activationcode) VALUES (@etcno,@harddiskid,@networkcardid,@activationcode);"
                                Dim c As New SqlCommand(s, cn)

                                c.Parameters.AddWithValue("@etcno", etcno)
                                c.Parameters.AddWithValue("@harddiskid", harddiskid.Trim())
                                c.Parameters.AddWithValue("@networkcardid", networkcardid.Trim())
                                c.Parameters.AddWithValue("@activationcode", activationcode.Trim())

                                ' Success needs exactly one inserted row.
                                If c.ExecuteNonQuery() = 1 Then
                                    ret = "Activation Successful."
                                End If

                                c.Dispose()
                                DBdisConnect1(cn)
                            End If
                        Else
                            ret = "Activation Code is not yet Issued by TechSupport."
                        End If
                    Else
                        If isused = 1 Then
                            ret = "Activation Code Already Used."
                        ElseIf isused = -1 Then
                            ret = "Activation Code does not exist."
                        End If
                    End If
                Else
                    ret = "PC is already Activated"
                End If
            Else
                ret = "Server is Closed for any Transaction."
            End If

            Return ret
        Catch ex As Exception

            ' Any exception, including a Nothing hardware id or code reaching Trim, gives this
            ' fixed text instead of a fault.
            Return "Activation Error"
        End Try
    End Function

    <WebMethod()> _
    Public Function MachineInterface(ByVal etcno As String, ByVal Computername As String) As String
        Dim varResult As String = ""
        Dim cn As New SqlConnection
        Try
            If DBConnect1(cn) Then
                Dim s As String = "SELECT * FROM tblmachine2 WHERE etcno = @etcno and Computername =@computername"
                Dim c As New SqlCommand(s, cn)
                c.Parameters.AddWithValue("@Computername", Computername.Trim)
                c.Parameters.AddWithValue("@etcno", etcno.Trim)
                Dim dr As SqlDataReader
                dr = c.ExecuteReader()
                dr.Read()
                If dr.HasRows Then
                    ' Only the first matching row is used. ToString turns DBNull columns into
                    ' empty text, so a missing value shows up as two tildes side by side.
                    varResult = dr.Item("ETCNO").ToString + "~" + dr.Item("computername").ToString + "~" + dr.Item("Origfilename").ToString + "~" + dr.Item("productname").ToString + "~" + dr.Item("productversion").ToString + "~" + dr.Item("filepath").ToString + "~" + dr.Item("Active").ToString
                    dr.NextResult()
                Else
                    varResult = 1 & "Access Denied... Invalid Users!!!"
                    dr.Close()
                    DBdisConnect1(cn)
                    ' This path closes the reader and releases the connection before it returns,
                    ' because the shared clean-up below is not reached from here.
                    Return "False"
                End If
                dr.Close()
                c.Dispose()
                DBdisConnect1(cn)
            End If
        Catch ex As Exception
            ' The message is kept in the class-level ret, and the caller receives only "1".
            ret = ex.Message
            varResult = 1
        End Try
        Return varResult
    End Function
    ''' <summary>
    ''' Records the product name and version reported for one station's file in TblMachine2, matched
    ''' by etcno and OrigFilename. The result is "1" whenever no exception occurs, even when the
    ''' connection fails or no row matches, so callers cannot use it to confirm the update. After an
    ''' exception it returns the class-level ret, which holds only what earlier code on the same
    ''' instance left there.
    ''' </summary>
    <WebMethod()> _
    Public Function MachineInfo(ByVal etcno As String, ByVal filename As String, ByVal productname As String, ByVal productversion As String) As String
        Dim varResult As String = ""
        Try
            Dim cn As New SqlConnection
            If DBConnect1(cn) Then
                Dim s As String = "UPDATE TblMachine2 SET ProductName = @productname, ProductVersion = @productversion WHERE etcno = @etcno AND OrigFilename = @filename;"
                Dim c As New SqlCommand(s, cn)
                c.Parameters.AddWithValue("@productname", If(productname, ""))
                c.Parameters.AddWithValue("@productversion", If(productversion, ""))
                ' etcno is trimmed and must not be Nothing. The other values only have Nothing
                ' replaced by an empty string.
                c.Parameters.AddWithValue("@etcno", etcno.Trim)
                c.Parameters.AddWithValue("@filename", If(filename, ""))
                c.ExecuteNonQuery()
                c.Dispose()
                DBdisConnect1(cn)
            End If
            varResult = 1
        Catch ex As Exception
            Return ret
        End Try
        Return varResult
    End Function

    ''' <summary>
    ''' Closes today's open session rows in TblPETC_LOG for a station, station name, computer and
    ''' disk serial by stamping dtelogout and setting Status to OFFLINE. It first checks for an open
    ''' row, then runs the same UPDATE on both branches; only the result differs. It returns "True"
    ''' when an open row was seen and "33" when it was not. It returns "False" when the connection
    ''' fails or an exception comes before a result is set.
    ''' </summary>
    <WebMethod()> _
    Public Function WebLogout(ByVal etcno As String, ByVal varpetcname As String, ByVal hddsn As String, ByVal Computername As String) As String

        Dim varResult As String = "False"
        Try
            Dim cn As New SqlConnection
            If DBConnect1(cn) Then
                Dim s As String = "SELECT TOP 1 * FROM TBLPETC_LOG where petc_etcno = @petc_etcno and petc_etcname = @petc_etcname and Computername = @computername and HardiskSerial = @HardiskSerial and logdate = @logdate AND dtelogout IS NULL"
                Dim c As New SqlCommand(s, cn)
                c.Parameters.AddWithValue("@petc_etcno", etcno.Trim)
                ' Only rows logged today are meant to match. The date is sent as text in the
                ' server culture's short date format.
                c.Parameters.AddWithValue("@logdate", Now.ToShortDateString)
                c.Parameters.AddWithValue("@petc_etcname", varpetcname.Trim)
                c.Parameters.AddWithValue("@Computername", Computername.Trim)
                c.Parameters.AddWithValue("@HardiskSerial", hddsn.Trim)
                Dim dr As SqlDataReader
                dr = c.ExecuteReader()
                dr.Read()
                If dr.HasRows Then
                    ' The reader must be closed before the UPDATE, because a SqlConnection allows
                    ' only one open reader unless multiple active result sets are enabled. The
                    ' same applies on the other branch.
                    dr.Close()
                    Dim sql As String = "UPDATE TblPETC_LOG SET dtelogout = @dtelogout,Status = 'OFFLINE' " & _
                                        " where petc_etcno = @petc_etcno " & _
                                        " and petc_etcname = @petc_etcname and Computername = @Computername and HardiskSerial = @HardiskSerial " & _
                                        " and logdate = @logdate " & _
                                        " AND dtelogout IS NULL"
                    Dim cmd As New SqlCommand(sql, cn)
                    ' dtelogout is stored from the current time's default string form, so its
                    ' exact text follows the server's culture settings.
                    cmd.Parameters.AddWithValue("@dtelogout", CStr(Now))
                    cmd.Parameters.AddWithValue("@petc_etcno", etcno)
                    cmd.Parameters.AddWithValue("@petc_etcname", varpetcname)
                    cmd.Parameters.AddWithValue("@Computername", Computername.Trim)
                    cmd.Parameters.AddWithValue("@HardiskSerial", hddsn)
                    cmd.Parameters.AddWithValue("@logdate", Now.ToShortDateString)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    varResult = "True"
                Else
                    dr.Close()
                    Dim sql As String = "UPDATE TblPETC_LOG SET dtelogout = @dtelogout,Status = 'OFFLINE' " & _
                                        " where petc_etcno = @petc_etcno " & _
                                        " and petc_etcname = @petc_etcname and Computername = @Computername and HardiskSerial = @HardiskSerial " & _
                                        " and logdate = @logdate " & _
                                        " AND dtelogout IS NULL"
                    Dim cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@dtelogout", CStr(Now))
                    cmd.Parameters.AddWithValue("@petc_etcno", etcno)
                    cmd.Parameters.AddWithValue("@petc_etcname", varpetcname)
                    cmd.Parameters.AddWithValue("@Computername", Computername.Trim)
                    cmd.Parameters.AddWithValue("@HardiskSerial", hddsn)
                    cmd.Parameters.AddWithValue("@logdate", Now.ToShortDateString)
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    ' The not-found branch still runs the update, which then has no open row to
                    ' change, and reports "33" in place of "True".
                    varResult = "True"
                    varResult = "33"
                End If
            End If
            DBdisConnect1(cn)
        Catch ex As Exception
            Return varResult
        End Try
        Return varResult

    End Function
    ''' <summary>
    ''' Checks a user at a station and machine, builds the pipe-separated profile the client needs,
    ''' then logs the login in TblPETC_LOG. A loop runs qstatus from 0 to 5, but only steps 1, 2 and
    ''' 3 query anything: the user and station configuration, the station record and its expiry
    ''' dates, and the machine record. A failing step either leaves the loop with an error text,
    ''' which still reaches the log insert, or returns "4" or "5" at once, skipping the insert.
    ''' </summary>
    <WebMethod()> _
    Public Function WebLogin(ByVal username As String, ByVal password As String, ByVal hddsn As String, ByVal Computername As String, ByVal ETCNO As String) As String

        Try
            Dim qstatus As Integer

            ' This local ret hides the class field. It carries the partial or final answer from
            ' one pass to the next.
            Dim ret As String = ""
            Dim cn As New SqlConnection
            Dim varetcname As String = ""
            Dim v1 As String = ""
            Dim v2 As String = ""
            Dim v3 As String = ""
            Dim vetcformat As String = ""

            'Windows Disabled
            Dim varwindowsdisabled As String = ""

            Dim asof As Date = Date.Now
            If DBConnect1(cn) Then
                qstatus = 0
                ' Passes 0, 4 and 5 run no query and only rebuild the answer at the end of the
                ' loop body. After a full run, the answer is the one composed on the last pass.
                For qstatus = 0 To 5
                    Dim s As String = ""
                    If qstatus = 1 Then
                        s = "SELECT getdate() AS SERVERDATE ,fullname,username,password,isdisabled,ishardvalidation,hassearching,users.etcno  FROM users,tblconfig  WHERE username= @username AND password =@password and users.etcno = @etcno;"
                        ' Only this second statement is executed. It joins users to tblConfig on
                        ' Etcno so the user row and the station's switches come back together, and
                        ' TOP 1 keeps at most one row.
                        s = "SELECT TOP 1 GETDATE() AS SERVERDATE, dbo.users.fullname, dbo.users.username, dbo.users.password, dbo.tblConfig.IsDisabled, dbo.tblConfig.IsHardValidation,dbo.tblConfig.HasSearching, dbo.users.Etcno,dbo.tblConfig.IsWindowsdisabled " & _
                        " FROM dbo.users INNER JOIN dbo.tblConfig ON dbo.users.Etcno = dbo.tblConfig.etcno WHERE username= @username AND password =@password and users.etcno = @etcno;"

                        Dim c As New SqlCommand(s, cn)
                        c.Parameters.AddWithValue("@username", username.Trim())
                        c.Parameters.AddWithValue("@password", password.Trim())
                        c.Parameters.AddWithValue("@etcno", ETCNO.Trim())
                        Dim dr As SqlDataReader
                        dr = c.ExecuteReader()
                        dr.Read()
                        If dr.HasRows Then
                            ' ISDISABLED is compared as text, so only the exact value -1 denies
                            ' access. This is the value DISABLEDENABLED writes when a station is
                            ' disabled.
                            If dr.Item("ISDISABLED").ToString = "-1" Then
                                ' Denial text with the leading code 6. Leaving the loop here skips
                                ' steps 2 and 3 but not the log insert below.
                                ret = 6 & "|Access Denied..!!!"
                                Exit For
                            End If

                            ' A success starts with 0 followed directly by the server date text,
                            ' then the full name, for example "0<server date>|<fullname>". v2
                            ' keeps this part for the final answer.
                            ret = 0 & dr.Item("SERVERDATE").ToString & "|" & dr.Item("fullname").ToString
                            v2 = ret
                            ' Any IsWindowsdisabled other than "0" becomes -1, and "0" becomes -2,
                            ' so the client only ever receives -1 or -2 from this step.
                            If dr.Item("IsWindowsdisabled").ToString <> "0" Then
                                varwindowsdisabled = "-1"
                            Else
                                varwindowsdisabled = IIf(dr.Item("IsWindowsdisabled").ToString = "0", "-2", dr.Item("IsWindowsdisabled").ToString)
                            End If
                        Else
                            ' Code 1 with its text added directly after it, with no separator.
                            ret = 1 & "Access Denied... Invalid Users!!!"
                            Exit For
                        End If
                        dr.Close()
                        c.Dispose()
                    ElseIf qstatus = 2 Then
                        ' Step 2 reads the station record joined to its region, so REG_CODE can be
                        ' returned as the station format field.
                        s = "SELECT  TOP 1   dbo.etcInfo.*,  REG_CODE " & _
                               "  FROM dbo.etcInfo " & _
                               "INNER JOIN dbo.TBLREGION ON dbo.etcInfo.region = dbo.TBLREGION.REG_NUM " & _
                               "WHERE dbo.etcinfo.etcno = @etcno"
                        Dim cmd As New SqlCommand(s, cn)
                        cmd.Parameters.AddWithValue("@etcno", ETCNO.Trim)
                        Dim dr As SqlDataReader
                        dr = cmd.ExecuteReader()
                        dr.Read()
                        If dr.HasRows Then
                            varetcname = dr.Item("etcname").ToString
                            ' v1 starts with a pipe, giving
                            ' "|etcname|etcadd|authnumber|auth_date|expired_date|etcint".
                            ret = "|" & dr.Item("etcname").ToString & "|" & dr.Item("etcadd") & "|" & dr.Item("authnumber").ToString & "|" & dr.Item("auth_date").ToString & "|" & dr.Item("expired_date").ToString & "|" & dr.Item("etcint").ToString

                            vetcformat = dr.Item("REG_CODE").ToString
                            ' Both expiry dates must lie strictly after today. An expired_date
                            ' equal to today returns "4", and a Dti_expired on or before today
                            ' returns "5". These early returns leave before the log insert and
                            ' before DBdisConnect1.
                            Dim vtoday As DateTime = DateValue(Now)
                            Dim vexpired As Object = DateValue(dr.Item("expired_date").ToString)
                            If vexpired > vtoday Then
                                vtoday = DateValue(Now)
                                vexpired = DateValue(dr.Item("Dti_expired").ToString)
                                If vexpired > vtoday Then
                                    v1 = ret
                                Else
                                    ret = 5
                                    Return ret
                                End If
                            Else
                                ret = 4
                                Return ret
                            End If
                            v1 = ret
                        Else
                            ' Unknown station: code 2 followed by the disk serial and computer
                            ' name, separated by tildes, for example "2~<serial>~<computer>".
                            ret = 2 & "~" & hddsn & "~" & Computername.Trim
                            Exit For
                        End If
                        ret = v2 & "|" & v1
                        dr.Close()
                        cmd.Dispose()


                    ElseIf qstatus = 3 Then
                        ' Step 3 needs a detail row whose board equals the disk serial and whose
                        ' machine equals the computer name. Its fuel_type becomes v3.
                        s = "select * from etcinfo_dtl where etcno = @etcno and board = @hddsn and machine = @computername;"
                        Dim cmd As New SqlCommand(s, cn)
                        cmd.Parameters.AddWithValue("@etcno", ETCNO.Trim)
                        cmd.Parameters.AddWithValue("@hddsn", hddsn.Trim)
                        cmd.Parameters.AddWithValue("@computername", Computername.Trim)
                        Dim dr As SqlDataReader
                        dr = cmd.ExecuteReader()
                        dr.Read()
                        If dr.HasRows Then
                            ret = "|" & dr.Item("fuel_type").ToString
                            v3 = ret
                        Else
                            ' Unregistered machine: code 3 in the same tilde layout as code 2.
                            ret = 3 & "~" & hddsn & "~" & Computername.Trim
                            Exit For
                        End If
                        dr.Close()
                        cmd.Dispose()
                    End If
                    ' Full success layout: v2|v1|v3|format|windows flag. Because v1 and v3 already
                    ' begin with a pipe, the result has doubled separators, as in
                    ' "0<date>|<fullname>||<etcname>|...|<etcint>||<fuel>|<REG_CODE>|-2". On an
                    ' early exit this line has not run for the failing step, so ret keeps the
                    ' error text.
                    ret = v2 & "|" & v1 & "|" & v3 & "|" & vetcformat & "|" & varwindowsdisabled

                Next
                ' asof receives today's date through its short date text. With xxtrue and vexp2
                ' set by DONE, a login on or after the cut-off date replaces the whole answer with
                ' "False", but the login is still logged.
                asof = Now.ToShortDateString
                If xxtrue Then
                    If asof >= vexp2 Then
                        ret = False
                    End If
                End If

                ' The log insert runs for successful logins and for every error that left the loop
                ' with Exit For. logdate and dtelogin both get the full current time. WebLogout
                ' later looks for rows with these same keys and a null dtelogout.
                If DBConnect1(cn) Then
                    Dim sql As String = "INSERT INTO TblPETC_LOG (logdate,dtelogin, petc_etcno, petc_etcname, Computername, HardiskSerial, Status) VALUES (@logdate,@dtelogin , @petc_etcno, @petc_etcname, @Computername, @HardiskSerial, @Status);"
                    Dim cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@logdate", Now())
                    cmd.Parameters.AddWithValue("@dtelogin", Now())
                    cmd.Parameters.AddWithValue("@petc_etcno", ETCNO.Trim)
                    ' varetcname is still empty when step 2 did not run or found no station, so
                    ' the log row then has an empty station name.
                    cmd.Parameters.AddWithValue("@petc_etcname", varetcname.Trim)
                    cmd.Parameters.AddWithValue("@Computername", Computername.Trim)
                    cmd.Parameters.AddWithValue("@HardiskSerial", hddsn)
                    cmd.Parameters.AddWithValue("@Status", "ONLINE")
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                End If

                DBdisConnect1(cn)
            Else
                ' A connection failure gives "False", the Boolean turned into text.
                ret = False
            End If

            Return ret
        Catch ex As Exception
            ' Any exception, such as a Nothing argument reaching Trim or an expiry date that
            ' cannot be parsed, returns "0". That differs from a success string only in having no
            ' date or name after the leading 0.
            Return "0"
        End Try

    End Function

#Region "METHOD and FUNCTION NEW XT WEB SERVICE"

    ''' <summary>
    ''' Returns every dscmodel value of tblmodel in a table named YrModelList. An empty DataSet with
    ''' no tables comes back when the connection fails or an exception occurs, so callers must check
    ''' that the table exists before indexing it.
    ''' </summary>
    <WebMethod()> _
    Public Function GetYrModelList(ByVal usersession As String) As DataSet
        Dim DS As New DataSet

        Try
            Dim sql As String
            Dim CN As New SqlConnection
            Dim ADPT As SqlDataAdapter

            If DBConnect1(CN) Then

                sql = "SELECT dscmodel FROM tblmodel;"
                ADPT = New SqlDataAdapter(sql, CN)
                ADPT.Fill(DS, "YrModelList")

                ADPT.Dispose()
                DBdisConnect1(CN)
            End If
            Return DS

        Catch ex As Exception
            Return New DataSet
        End Try

    End Function

    ''' <summary>
    ''' Loads all of tblseries, ordered by idseries and whatever ETCNO holds, into a table named
    ''' SERIESD. The same DataSet is both the result and the ByRef argument. DISTINCT removes only
    ''' rows that are identical in every column. A connection failure leaves the result as a new
    ''' empty DataSet.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblSERIES(ByVal ETCNO As String, ByRef SERIESD As DataSet) As DataSet
        Dim DS1 As New DataSet
        Try

            SERIESD = New DataSet
            Dim CN1 As New SqlClient.SqlConnection

            If DBConnect1(CN1) Then

                Dim SQL As String = "SELECT DISTINCT * FROM tblseries ORDER BY idseries"
                Dim DP As New SqlClient.SqlDataAdapter(SQL, CN1)
                DP.Fill(SERIESD, "SERIESD")
                DP.Dispose()
                DBdisConnect1(CN1)

                DS1 = SERIESD
            Else

            End If
            Return DS1

        Catch ex As Exception
        End Try
        Return DS1

    End Function

    ''' <summary>
    ''' Finds a station's conduction records whose trimmed first and last names, joined by a single
    ''' space, equal conductname. For example, firstconduct " A " and lastconduct "B  " compare as
    ''' "A B". The match is on the whole joined text, so extra inner spaces in the argument find
    ''' nothing. Results go to a table named CONDUCTLIST; an exception's message is kept in ret.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblCONDUCTNAME(ByVal ETCNO As String, ByVal conductname As String, ByRef CONDUCTLIST As DataSet) As DataSet
        Try
            CONDUCTLIST = New DataSet
            Dim CN1 As New SqlConnection

            If DBConnect1(CN1) Then
                Dim SQL As String = "SELECT DISTINCT * FROM TBLCONDUCT where etcno = @etcno AND CONCAT(LTRIM(RTRIM(firstconduct)), ' ', LTRIM(RTRIM(lastconduct))) = @conductname;"

                Dim DP As New SqlDataAdapter(SQL, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", ETCNO)
                DP.SelectCommand.Parameters.AddWithValue("@conductname", If(conductname, ""))
                DP.Fill(CONDUCTLIST, "CONDUCTLIST")
                DP.Dispose()

                DBdisConnect1(CN1)
            End If
        Catch ex As Exception
            ret = ex.Message
        End Try
        Return CONDUCTLIST
    End Function

    ''' <summary>
    ''' Returns all TBLCONDUCT rows for one station in a table named COLORD, not CONDUCTD, so
    ''' callers must look the table up under that name. GetMVECT selects the same rows but names its
    ''' table TMPDS. A connection failure returns a new empty DataSet.
    ''' </summary>
    <WebMethod()> _
       Public Function GetTblCONDUCT(ByVal ETCNO As String, ByRef CONDUCTD As DataSet) As DataSet
        Dim DS1 As New DataSet
        Try
            CONDUCTD = New DataSet
            Dim CN1 As New SqlClient.SqlConnection

            If DBConnect1(CN1) Then
                Dim SQL As String = "SELECT DISTINCT * FROM TBLCONDUCT where etcno  = @etcno ;"

                Dim DP As New SqlClient.SqlDataAdapter(SQL, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", ETCNO)
                DP.Fill(CONDUCTD, "COLORD")
                DP.Dispose()

                DBdisConnect1(CN1)
                DS1 = CONDUCTD
            Else

            End If
            Return DS1

        Catch ex As Exception
        End Try
        Return DS1

    End Function

    ''' <summary>
    ''' Returns the whole TBLCOLOR table, newest idcolor first, in a table named COLORD, whatever
    ''' ETCNO holds. After a successful fill the ByRef argument and the result are the same DataSet;
    ''' on failure an empty DataSet comes back.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblCOLOR(ByVal ETCNO As String, ByRef COLORD As DataSet) As DataSet
        Dim DS1 As New DataSet



        Try
            COLORD = New DataSet
            Dim CN1 As New SqlClient.SqlConnection


            If DBConnect1(CN1) Then
                Dim SQL As String = "SELECT DISTINCT * FROM TBLCOLOR ORDER BY idcolor desc "

                Dim DP As New SqlClient.SqlDataAdapter(SQL, CN1)

                DP.Fill(COLORD, "COLORD")
                DP.Dispose()
                DS1 = COLORD

                DBdisConnect1(CN1)
            Else

            End If
            Return DS1

        Catch ex As Exception

        End Try
        Return DS1

    End Function

    ''' <summary>
    ''' Returns makes newest idmake first, renaming noMake to makeno and dscmake to makename, so
    ''' clients see those column names. The rows are filled into the returned DataSet under the
    ''' table name MAKED. The ByRef MAKED argument is reset to a new DataSet and gets no rows, so
    ''' callers must use the return value.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblMAKE(ByVal etcno As String, ByRef MAKED As DataSet) As DataSet
        Dim DS1 As New DataSet

        Try

            MAKED = New DataSet
            Dim CN1 As New SqlClient.SqlConnection

            If DBConnect1(CN1) Then
                Dim SQL As String = "SELECT idmake, noMake as makeno, dscmake as makename FROM tblmake ORDER BY idmake desc "
                Dim DP As New SqlClient.SqlDataAdapter(SQL, CN1)
                DP.Fill(DS1, "MAKED")
                DP.Dispose()
                DBdisConnect1(CN1)

            Else

            End If
            Return DS1

        Catch ex As Exception
        End Try
        Return DS1

    End Function

    ''' <summary>
    ''' Delivers the vehicle types flagged as changed for one station, then clears the flag so each
    ''' change is handed out once. The read takes rows with SWIUPDATED = 1, and a second connection
    ''' sets them back to 0 for the same station. If the reset raises an exception, the caught error
    ''' still returns the rows already read while their flags stay 1, so they are sent again on the
    ''' next call.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblMVTYPE(ByVal ETCNO As String, ByRef TMPDS As DataSet) As DataSet
        Dim DS As New DataSet
        Try
            TMPDS = New DataSet
            Dim CN1 As New SqlConnection
            If DBConnect1(CN1) Then

                Dim SQL3 As String = "SELECT  *  FROM tblMVType2 where petcno = @petcno AND SWIUPDATED = 1;"
                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@petcno", If(ETCNO, ""))
                DP.Fill(TMPDS, "TMPDS")
                DP.Dispose()
                DBdisConnect1(CN1)
                DS = TMPDS
                Dim cnX As New SqlConnection
                If DBConnect1(cnX) Then
                    SQL3 = "UPDATE tblMVType2 " & _
                            " SET swiupdated = @swiupdated" & _
                            " WHERE PETCNO=@PETCNO AND swiUpdated = 1;"
                    Dim sqlcmd As New SqlCommand(SQL3, cnX)
                    sqlcmd.Parameters.AddWithValue("@PETCNO", ETCNO.Trim)
                    sqlcmd.Parameters.AddWithValue("@swiUpdated", 0)
                    ' The number of rows reset is kept in the class-level ret as text.
                    ret = sqlcmd.ExecuteNonQuery()
                    sqlcmd.Dispose()
                    DBdisConnect1(cnX)

                End If
            Else

            End If
            Return DS

        Catch ex As Exception
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Joins the station's machine detail row to its TblMachine2 rows, newest detail record first,
    ''' so a client sees the board, the machine name and the files set up for that machine. Only the
    ''' second SQL3 text is executed. TMPDS is passed ByVal, so rows reach the caller only through
    ''' the return value. On a connection failure or exception the function ends without a Return,
    ''' and the caller gets Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMachineName(ByVal ETCNO As String, ByVal Computername As String, ByVal HDDSerial As String, ByVal TMPDS As DataSet) As DataSet
        Try

            TMPDS = New DataSet

            Dim CN1 As New SqlConnection


            If DBConnect1(CN1) Then
                Dim SQL3 As String = "select top 1 etcno,board,fuel_type,Machine from etcinfo_dtl where etcno = '" & ETCNO & "' and machine = '" & Computername & "' and Board = '" & HDDSerial & "' ORDER BY RECID DESC"
                ' A detail row matches only when etcno, machine and Board all equal the arguments.
                ' Each TblMachine2 row with the same etcno and ComputerName adds one output row.
                SQL3 = "SELECT  etcinfo_dtl.Board,  etcinfo_dtl.Machine, etcinfo_dtl.etcno," & _
                       " TblMachine2.OrigFilename, TblMachine2.ProductName, TblMachine2.ProductVersion," & _
                            " TblMachine2.FilePath AS FILEPATH, " & _
                            " TblMachine2.Active" & _
                         " FROM etcinfo_dtl INNER JOIN TblMachine2 ON" & _
                            " etcinfo_dtl.etcno = TblMachine2.etcno" & _
                            " AND etcinfo_dtl.Machine = TblMachine2.ComputerName " & _
                            " where etcinfo_dtl.etcno = @etcno and" & _
                            " etcinfo_dtl.machine = @machine and" & _
                            " etcinfo_dtl.Board = @board ORDER BY etcinfo_dtl.RECID DESC"
                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                DP.SelectCommand.Parameters.AddWithValue("@machine", If(Computername, ""))
                DP.SelectCommand.Parameters.AddWithValue("@board", If(HDDSerial, ""))
                DP.Fill(TMPDS, "TMPDS")

                DP.Dispose()
                DBdisConnect1(CN1)
                Return TMPDS
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Fetches the newest photo row, by highest recordid, that UPLOADPICTURES stored for a station,
    ''' transaction id and plate. A connection failure or exception gives Nothing rather than an
    ''' empty DataSet; on an exception the message goes to ret.
    ''' </summary>
    <WebMethod()> _
    Public Function GetIMAGE(ByVal ETCNO As String, ByVal VIDTRANS As Integer, ByVal NUMPLATE As String, ByRef TMPDS As DataSet) As DataSet
        Try

            TMPDS = New DataSet
            Dim CN1 As New SqlConnection

            If DBConnect1(CN1) Then
                Dim SQL3 As String = "select TOP 1  * from tblphoto where etcno = @etcno AND idtrans = @idtrans and NUMPLATE = @numplate order by recordid desc"

                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                ' The transaction id is bound as its text form, for example 1057 as "1057".
                DP.SelectCommand.Parameters.AddWithValue("@idtrans", CStr(VIDTRANS))
                DP.SelectCommand.Parameters.AddWithValue("@numplate", If(NUMPLATE, ""))
                DP.Fill(TMPDS, "TMPDS")

                DP.Dispose()
                DBdisConnect1(CN1)
                Return TMPDS
            Else

            End If

        Catch ex As Exception
            ret = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns all tblconduct rows for the station in a table named TMPDS. It gives Nothing when
    ''' the connection fails or an exception occurs.
    ''' </summary>
    <WebMethod()> _
    Public Function GetMVECT(ByVal ETCNO As String, ByRef TMPDS As DataSet) As DataSet
        Try

            TMPDS = New DataSet
            Dim CN1 As New SqlConnection
            If DBConnect1(CN1) Then
                Dim SQL3 As String = "select * from tblconduct where etcno = @etcno"

                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                DP.Fill(TMPDS, "TMPDS")

                DP.Dispose()
                DBdisConnect1(CN1)
                Return TMPDS
            Else

            End If

        Catch ex As Exception
            ret = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Hands out the library updates a station has not yet acknowledged, meaning rows with
    ''' swi_updated = 0. The client acknowledges them through UpdateTbLibrary or UpdateLibraryTbl,
    ''' which set the flag to 1 so the rows stop appearing here. It returns Nothing on a connection
    ''' failure or exception, and the exception is discarded.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTbLibrary(ByVal ETCNO As String, ByRef TMPDS As DataSet) As DataSet
        Try

            TMPDS = New DataSet
            Dim CN1 As New SqlConnection


            If DBConnect1(CN1) Then
                Dim SQL3 As String = "select * from tbl_lib_updates where swi_updated = 0 and petc_no = @etcno"

                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                DP.Fill(TMPDS, "TMPDS")

                DP.Dispose()
                DBdisConnect1(CN1)
                Return TMPDS
            Else

            End If

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Returns every distinct tblmodel row, then clears the swiupdated flag on tblmodel2 for the
    ''' station. The result is set through the function name before the reset runs, so an exception
    ''' in the reset is swallowed and the model list is still returned. A failure before that point
    ''' returns Nothing.
    ''' </summary>
    <WebMethod()> _
    Public Function GetTblModel(ByVal ETCNO As String, ByRef TMPDS As DataSet) As DataSet
        Try

            TMPDS = New DataSet
            Dim CN1 As New SqlConnection
            If DBConnect1(CN1) Then

                Dim SQL3 As String = "SELECT  distinct  * FROM tblmodel"

                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.Fill(TMPDS, "TMPDS")
                DP.Dispose()
                DBdisConnect1(CN1)
                GetTblModel = TMPDS
                Dim cnX As New SqlConnection
                If DBConnect1(cnX) Then
                    SQL3 = "UPDATE tblmodel2 " & _
                            " SET swiupdated = @swiupdated" & _
                            " WHERE PETCNO=@PETCNO AND swiUpdated = 1;"
                    Dim sqlcmd As New SqlCommand(SQL3, cnX)
                    sqlcmd.Parameters.AddWithValue("@PETCNO", ETCNO.Trim)
                    sqlcmd.Parameters.AddWithValue("@swiUpdated", 0)
                    ret = sqlcmd.ExecuteNonQuery()
                    sqlcmd.Dispose()
                    DBdisConnect1(cnX)

                End If
            Else

            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Lists a station's tblmiddle transactions with statuscode '1' inserted between two dates,
    ''' using the DBConnect20 connection rather than DBConnect1. The end date is moved forward one
    ''' day so the whole last day is included: dt1 on day D and dt2 on day E give the range from D
    ''' 00:00 to E+1 00:00, both ends inclusive under BETWEEN. Columns are renamed for display, such
    ''' as NUMPLATE AS PLATE NO.
    ''' </summary>
    <WebMethod()> _
    Public Function GetReport(ByVal ETCNO As String, ByVal dt1 As String, ByVal dt2 As String, ByVal varFuelType As String, ByVal VSTATUS As String, ByRef TMPDS2 As DataSet) As DataSet
        Dim SQL3 As String
        Try

            TMPDS2 = New DataSet
            Dim CN20 As New SqlConnection

            If DBConnect20(CN20) Then
                SQL3 = "select Datetime_inserted AS [DATE INSERTED], NUMPLATE AS [PLATE NO],mv_fileno as [MV FILENO], cec_no as [CEC NUMBER],vehicle_denomination, FUELTYPE, DENR_RESULT from tblmiddle where etcno = @etcno AND datetime_inserted between  @dt1 and @dt2 and statuscode = '1'"

                Dim DP As New SqlDataAdapter(SQL3, CN20)
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                ' Dates are parsed with CDate and sent back as text, so both the input strings and
                ' the parameter text follow the server's current culture. A date that cannot be
                ' parsed raises an exception, and the function returns Nothing.
                DP.SelectCommand.Parameters.AddWithValue("@dt1", CStr(CDate(dt1)))
                DP.SelectCommand.Parameters.AddWithValue("@dt2", CStr(CDate(dt2).AddDays(1)))
                DP.Fill(TMPDS2, "TMPDS2")
                DP.Dispose()
                DBdisConnect20(CN20)
                Return TMPDS2
            Else

            End If


        Catch ex As Exception
            ret = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Counts a station's tests with status 1 for one computer, disk serial and fuel type between
    ''' two dates, grouped by OTH_PROVINCE. UPLOADTRANS fills OTH_PROVINCE with the client's
    ''' computer name, and it is joined to etcinfo_dtl.Machine; fld2 is compared with the disk
    ''' serial. Since the filter fixes OTH_PROVINCE, the table has at most one row, and no rows
    ''' means no tests. Unlike GetReport, no day is added to dt_2.
    ''' </summary>
    <WebMethod()> _
    Public Function GetCapping(ByVal ETCNO As String, ByVal dt_1 As String, ByVal dt_2 As String, ByVal varFuelType As String, ByVal VarComputer As String, ByVal VarHardisk As String, ByRef TMPDS As DataSet) As DataSet
        Dim SQL3 As String
        Try

            TMPDS = New DataSet
            Dim CN1 As New SqlConnection
            ' Clients may send the short form GAS, which is expanded to the stored value Gasoline.
            ' Every other fuel text is used as given.
            If varFuelType = "GAS" Then varFuelType = "Gasoline"
            If DBConnect1(CN1) Then

                SQL3 = "SELECT COUNT(*) AS total, dbo.NeWcarinfo.OTH_PROVINCE" & _
                       " FROM dbo.NeWcarinfo INNER JOIN dbo.etcinfo_dtl" & _
                       " ON dbo.NeWcarinfo.etcno = dbo.etcinfo_dtl.etcno" & _
                       " AND dbo.NeWcarinfo.OTH_PROVINCE = dbo.etcinfo_dtl.Machine" & _
                       " WHERE (dbo.NeWcarinfo.OTH_PROVINCE = @computer)" & _
                       " AND (dbo.NeWcarinfo.DATETIME_TESTED BETWEEN @dt1" & _
                       " and @dt2) AND " & _
                       " (dbo.NeWcarinfo.FUEL_TYPE = @fueltype) AND" & _
                       " (dbo.NeWcarinfo.fld2 = @hardisk)" & _
                       " AND (dbo.NeWcarinfo.etcno = @etcno) AND " & _
                       " (STATUSCODE = 1) " & _
                       " GROUP BY dbo.NeWcarinfo.OTH_PROVINCE"

                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.SelectCommand.Parameters.AddWithValue("@computer", If(VarComputer, ""))
                DP.SelectCommand.Parameters.AddWithValue("@dt1", CStr(CDate(dt_1)))
                DP.SelectCommand.Parameters.AddWithValue("@dt2", CStr(CDate(dt_2)))
                DP.SelectCommand.Parameters.AddWithValue("@fueltype", If(varFuelType, ""))
                DP.SelectCommand.Parameters.AddWithValue("@hardisk", If(VarHardisk, ""))
                DP.SelectCommand.Parameters.AddWithValue("@etcno", If(ETCNO, ""))
                DP.Fill(TMPDS, "TMPDS")
                DP.Dispose()
                DBdisConnect1(CN1)
                Return TMPDS
            Else

            End If


        Catch ex As Exception
            ret = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Copies one transaction's confirmation result from tblmiddle into NEWCARINFO, then flags the
    ''' tblmiddle row with swi_etc = '-1'. NEWCARINFO is updated first, so a failure before the flag
    ''' is set leaves the row unflagged. It returns 1 once the lookup has run, whether or not a row
    ''' was found; -4 when neither connection opens; and -1 on any exception. The matched rows also
    ''' come back through TMPDS.
    ''' </summary>
    <WebMethod()> _
    Public Function GetConfirmCode(ByVal ETCNO As String, ByVal VARNumplate As String, ByVal VarCecnumber As String, ByVal varidtrans As String, ByRef Authcode As String, ByRef TMPDS As DataSet) As Integer

        Dim RUN As Integer = 0

        Try

            TMPDS = New DataSet

            Dim CN1002 As New SqlConnection


            If DBConnect1(CN1002) Then
                Dim sql3 As String = "SELECT * FROM  tblmiddle  where etcno = @etcno and numplate = @numplate and cec_no = @cec_no and idtrans = @idtrans"

                Dim DP1002 As New SqlClient.SqlDataAdapter(sql3, CN1002)

                DP1002.SelectCommand.Parameters.AddWithValue("@etcno", ETCNO)
                DP1002.SelectCommand.Parameters.AddWithValue("@numplate", VARNumplate)
                DP1002.SelectCommand.Parameters.AddWithValue("@cec_no", VarCecnumber)
                DP1002.SelectCommand.Parameters.AddWithValue("@idtrans", varidtrans)

                DP1002.Fill(TMPDS, "TMPDS")
                DP1002.Dispose()
                DBdisConnect1(CN1002)
                RUN = 1
            Else
                RUN = -4

            End If

            Dim cnX As New SqlConnection
            If DBConnect1(cnX) Then
                ' If the first connection failed, TMPDS has no table, so Tables(0) raises an
                ' exception and the result is -1 whenever this second connection opened. With no
                ' matching rows the method returns 1 without touching either table.
                If TMPDS.Tables(0).Rows.Count > 0 Then
                    Dim cmd As New SqlCommand

                    cmd.CommandText = "UPDATE NEWCARINFO SET authentication_no = @authentication_no," & _
                                      "statuscode = @statuscode, statusdesc = @statusdesc " & _
                                      " WHERE IDTRANS = @idtrans AND PLATE_NO = @plate_no and cec_number = @cec_number"
                    ' Only the first matching row is used. cdeconfirm becomes
                    ' NEWCARINFO.authentication_no, and the status columns are copied across
                    ' unchanged.
                    cmd.Parameters.AddWithValue("@authentication_no", TMPDS.Tables(0).Rows(0).Item("cdeconfirm").ToString)
                    cmd.Parameters.AddWithValue("@statuscode", TMPDS.Tables(0).Rows(0).Item("statuscode").ToString)
                    cmd.Parameters.AddWithValue("@statusdesc", TMPDS.Tables(0).Rows(0).Item("statusdesc").ToString)
                    cmd.Parameters.AddWithValue("@idtrans", TMPDS.Tables(0).Rows(0).Item("idtrans").ToString)
                    cmd.Parameters.AddWithValue("@plate_no", TMPDS.Tables(0).Rows(0).Item("numplate").ToString)
                    cmd.Parameters.AddWithValue("@cec_number", VarCecnumber)

                    cmd.Connection = cnX
                    cmd.ExecuteNonQuery()
                    cmd.Dispose()
                    DBdisConnect1(cnX)
                Else
                    DBdisConnect1(cnX)
                    Return RUN

                End If

                Dim CN1002x As New SqlConnection
                If DBConnect1(CN1002x) Then
                    Dim cmd As New SqlCommand
                    cmd.CommandText = "Update TBLMIDDLE set swi_etc = '-1' where etcno = @etcno and idtrans = @idtrans and numplate = @numplate and cec_no = @cec_no"
                    cmd.Parameters.AddWithValue("@etcno", ETCNO)
                    cmd.Parameters.AddWithValue("@idtrans", varidtrans)
                    cmd.Parameters.AddWithValue("@numplate", VARNumplate)
                    cmd.Parameters.AddWithValue("@cec_no", VarCecnumber)

                    cmd.Connection = CN1002x
                    cmd.ExecuteNonQuery()

                    cmd.Dispose()
                End If
                DBdisConnect1(CN1002x)
            End If

            Return RUN
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Checks an operator's TESDA number against the newest enabled TBLconduct record of a station
    ''' and returns a short status text. An expiration_date on or before today returns
    ''' "&lt;first&gt; &lt;last&gt;-&lt;expiration date&gt;". Otherwise lto_expired must be after
    ''' today to return "0", else "False". "11" means no enabled record, "False" also means no
    ''' connection, and an exception returns whatever had already been set.
    ''' </summary>
    <WebMethod()> _
    Public Function Get_TESDA_VAL(ByVal etcno As String, ByVal TESDANUM As String) As String

        Dim varvalue As String = ""

        Try
            Dim cn As New SqlConnection

            If DBConnect1(cn) Then
                Dim sql As String = "select TOP 1 CONVERT(varchar,getdate() ,101) AS  serverdate,* from TBLconduct where " & _
                " etcno = @etcno " & _
                " and TESDANum = @tesdanum AND swidisable = 0 ORDER BY idconduct desc"

                Dim cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@etcno", If(etcno, ""))
                cmd.Parameters.AddWithValue("@tesdanum", If(TESDANUM, ""))
                Dim dr As SqlDataReader
                Dim xx1, xx2 As String
                dr = cmd.ExecuteReader()
                dr.Read()
                If dr.HasRows Then

                    ' Both dates are written as MM/dd/yyyy text and parsed back, which drops the
                    ' time of day so whole days are compared. A record expiring later today
                    ' therefore counts as expired, since its day equals today.
                    xx1 = Convert.ToDateTime(dr("expiration_date")).ToString("MM/dd/yyyy")
                    xx2 = Convert.ToDateTime(Now()).ToString("MM/dd/yyyy")

                    If CDate(xx1) <= CDate(xx2) Then
                        varvalue = Trim(dr.Item("firstconduct")) & " " &
                                   Trim(dr.Item("lastconduct")) & "-" &
                                   CDate(dr.Item("expiration_date"))
                        Return varvalue
                    Else

                        Dim asof As DateTime = DateValue(Now)
                        Dim tesexp As Object = DateValue(dr.Item("lto_expired").ToString)
                        If tesexp > asof Then
                            ' A future lto_expired gives "0", which is set again just after this
                            ' If block.
                            varvalue = 0
                        Else
                            varvalue = False
                            Return varvalue
                        End If
                        varvalue = 0

                    End If
                Else
                    varvalue = 11
                End If
            Else
                varvalue = False
            End If


        Catch ex As Exception
        End Try

        Return varvalue
    End Function

    ''' <summary>
    ''' Reads one transaction's tblmiddle result through the DBConnect6 connection and returns it as
    ''' "flag|confirmation|statuscode|statusdesc". It then copies the result into NEWCARINFO and
    ''' flags the tblmiddle row with swi_etc = '-1'. The flag is 1 when statuscode is 1 or 0, and 2
    ''' otherwise. An empty cdeconfirm is sent as "0", so statuscode 1 with no confirmation gives
    ''' "1|0|1|&lt;desc&gt;". "-1" means no row or an exception.
    ''' </summary>
    <WebMethod()> _
    Public Function Get_C_CODE(ByVal etcno As String, ByVal idtrans As String, ByVal numplate As String, ByVal cec_no As String) As String
        Dim retvarnum As String = ""
        Try

            Dim CN4 As New SqlConnection
            Dim CN1 As New SqlConnection
            Dim varCsql As String = ""

            If DBConnect6(CN4) Then
                varCsql = "select top 1 * from tblmiddle where etcno = @etcno and idtrans = @idtrans and numplate = @PLATENO and cec_no = @cec_no"

                Dim cmd1 As New SqlCommand(varCsql, CN4)

                cmd1.CommandType = CommandType.Text
                cmd1.Parameters.AddWithValue("@ETCNO", etcno.Trim)
                cmd1.Parameters.AddWithValue("@IDTRANS", idtrans.Trim)
                cmd1.Parameters.AddWithValue("@PLATENO", numplate.Trim)
                cmd1.Parameters.AddWithValue("@CEC_NO", cec_no.Trim)

                Dim dr As SqlDataReader

                dr = cmd1.ExecuteReader()
                If dr.HasRows Then
                    If dr.Read() Then
                        ' statuscode is compared as text against the numbers 1 and 0, which
                        ' converts the text to a number. A non-numeric or empty statuscode raises
                        ' an exception, and the method returns "-1".
                        If dr.Item("statuscode").ToString <> 1 And dr.Item("statuscode").ToString <> 0 Then
                            Dim vconfirmationcode As String = IIf(dr.Item("cdeconfirm").ToString = "", "0", dr.Item("cdeconfirm").ToString)
                            retvarnum = "2" & "|" & vconfirmationcode & "|" & dr.Item("statuscode").ToString & "|" & dr.Item("statusdesc").ToString
                        Else
                            Dim vconfirmationcode As String = IIf(dr.Item("cdeconfirm").ToString = "", "0", dr.Item("cdeconfirm").ToString)
                            retvarnum = "1" & "|" & vconfirmationcode & "|" & dr.Item("statuscode").ToString & "|" & dr.Item("statusdesc").ToString
                        End If
                        ' If the NEWCARINFO connection cannot be opened, the formatted result is
                        ' returned at once without flagging tblmiddle.
                        If DBConnect1(CN1) Then
                            Dim cmd As New SqlCommand
                            cmd.CommandText = "UPDATE NEWCARINFO SET authentication_no = @authentication_no," & _
                                              "statuscode = @statuscode, statusdesc = @statusdesc " & _
                                              " WHERE IDTRANS = @idtrans AND PLATE_NO = @plate_no and cec_number = @cec_number"
                            cmd.Parameters.AddWithValue("@authentication_no", dr.Item("cdeconfirm").ToString)
                            cmd.Parameters.AddWithValue("@statuscode", dr.Item("statuscode").ToString)
                            cmd.Parameters.AddWithValue("@statusdesc", dr.Item("statusdesc").ToString)
                            cmd.Parameters.AddWithValue("@idtrans", dr.Item("IDTRANS").ToString)
                            cmd.Parameters.AddWithValue("@plate_no", dr.Item("NUMPLATE").ToString)
                            cmd.Parameters.AddWithValue("@cec_number", cec_no)

                            cmd.Connection = CN1
                            cmd.ExecuteNonQuery()
                            cmd.Dispose()
                            DBdisConnect1(CN1)
                        Else
                            Return retvarnum
                        End If

                        ' The tblmiddle flag uses the etcno read from the row itself, together
                        ' with the caller's idtrans, plate and cec number.
                        If DBConnect6(CN4) Then
                            Dim cmd As New SqlCommand
                            cmd.CommandText = "Update TBLMIDDLE set swi_etc = '-1' where etcno = @etcno and idtrans = @idtrans and numplate = @numplate and cec_no = @cec_no"
                            cmd.Parameters.AddWithValue("@etcno", dr.Item("etcno").ToString)
                            cmd.Parameters.AddWithValue("@idtrans", idtrans)
                            cmd.Parameters.AddWithValue("@numplate", numplate)
                            cmd.Parameters.AddWithValue("@cec_no", cec_no)

                            cmd.Connection = CN4
                            cmd.ExecuteNonQuery()
                            cmd.Dispose()
                        End If

                        DBdisConnect6(CN4)
                    End If
                Else
                    retvarnum = "-1" 'Record not Found in the Server
                End If

            End If
        Catch ex As Exception
            ' -1 is turned into the text "-1", the same text used for a missing record.
            Return -1
        End Try
        Return retvarnum

    End Function

    ''' <summary>
    ''' Uploads a transaction DataSet through InsertTransaction and reports the outcome as a numeric
    ''' code. It gives 21 when the connection cannot be made, 23 when InsertTransaction returns a
    ''' positive number, 3 otherwise, and -1 on an exception. The codes pass through a String
    ''' variable and are converted back to Integer on return.
    ''' </summary>
    <WebMethod()> _
    Public Function UploadTransaction(ByVal MVDS As DataSet) As Integer
        Dim varretval As String = ""
        Dim cn As New SqlConnection
        Try

            'Success
            varretval = 15

            'Failed
            varretval = 21


            If DBConnect1(cn) Then
                varretval = 22

                ' Any count above zero from InsertTransaction counts as success.
                If InsertTransaction(MVDS) > 0 Then
                    varretval = 23
                Else
                    varretval = 3

                End If
            End If

        Catch ex As Exception
            Return -1
        End Try
        Return varretval

    End Function

    ''' <summary>
    ''' Switches a station's tblconfig flags between two fixed sets. vdisabled False writes
    ''' isdisabled 0 and sets ishardvalidation and hassearching to -1; True writes isdisabled -1 and
    ''' the other two 0. WebLogin and ACCESS_LEVEL deny access when isdisabled reads -1. The return
    ''' is 11 after enabling or 10 after disabling when at least one row changed, and -1 otherwise.
    ''' </summary>
    <WebMethod()> _
    Public Function DISABLEDENABLED(ByVal ETCNO As String, ByVal vdisabled As Boolean) As String
        Dim varvalue As String = ""
        Dim cn As New SqlConnection
        Dim vsimpledisabled As String
        Dim vwindowsdisabled As String
        Dim vhasisvalindation As String


        Try

            If DBConnect1(cn) Then
                If vdisabled = False Then
                    vsimpledisabled = "0"
                    vwindowsdisabled = "-1"
                    vhasisvalindation = "-1"
                    varvalue = 11
                Else
                    vsimpledisabled = "-1"
                    vwindowsdisabled = "0"
                    vhasisvalindation = "0"
                    varvalue = 10
                End If
                ' All three flags change together; this method cannot set one of them alone.
                Dim sql As String = "UPDATE tblconfig " & _
                                    "SET isdisabled= @isdisabled," & _
                                    " ishardvalidation = @ishardvalidation," & _
                                    " hassearching = @hassearching" & _
                                    " WHERE etcno=@etcno;"

                Dim cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@ETCNO", ETCNO.Trim)
                cmd.Parameters.AddWithValue("@isdisabled", vsimpledisabled)
                cmd.Parameters.AddWithValue("@ishardvalidation", vwindowsdisabled)
                cmd.Parameters.AddWithValue("@hassearching", vhasisvalindation)
                ' varvalue briefly holds the affected-row count, replacing the code set above. The
                ' block below turns that count into the final code.
                varvalue = cmd.ExecuteNonQuery()

                cmd.Dispose()
                DBdisConnect1(cn)
            Else
            End If
            ' Val of an empty string is 0, so a failed connection lands here as -1, as does an
            ' etcno with no tblconfig row.
            If Val(varvalue) < 1 Then
                varvalue = -1
            ElseIf vdisabled = False Then
                varvalue = 11
            Else
                varvalue = 10
            End If

        Catch ex As Exception
            varvalue = -1
        End Try

        Return varvalue
    End Function

    ''' <summary>
    ''' Inserts the first row of the uploaded DataSet's mvtdata table into newcarinfo as one test
    ''' record and returns "44" on success. A connection failure or any exception returns an empty
    ''' string, since the catch block is empty. Inside the With block, !name is shorthand for
    ''' .Item("name") on that DataRow, so every such column must exist in the uploaded table or the
    ''' insert is abandoned.
    ''' </summary>
    <WebMethod()> _
    Public Function UPLOADTRANS(ByVal MVDS As DataSet) As String
        Dim varret As String = ""
        Dim cn As New SqlConnection
        Dim vexpdate As Date
        Try
            If xxtrue = True Then
                If vexpdate >= vexp2 Then
                    varret = False
                End If
            End If

            If DBConnect1(cn) Then
                ' Only row 0 is used. A DataSet without a mvtdata table, or with no rows in it,
                ' raises an exception, and nothing is inserted.
                With MVDS.Tables("mvtdata").Rows(0)
                    Dim vsqlI As String = ""

                    vsqlI = "INSERT INTO newcarinfo" &
                            "(etcno,idtrans,dteapply,plate_no,mv_file_no,cr_no,or_no,swicompany," &
                            "organization,fname,mname,lname,owner_address,swimotor,vehicle_model," &
                            "engine_no,chassis_no,make,classification,notype,color,gross_mv_weight," &
                            "petc_accr_no,date_first_reg,typtrans,typdevice,recstatus,notest,noconduct," &
                            "test_ave_d,test_co,test_hc,test_co2,TEST_O2,test_temp,test_n,rpm,datetime_tested," &
                            "petc_result,fuel_type,diesel_type,vehicle_series,test_purpose,cec_number,fld13,retest," &
                            "reprint,region_code,operator,tesda,fld1,fld2,fld3,fld5,fld7,fld8,fld9,fld10,mv_type,g1,g2,g3," &
                            "datetime_uploaded,g10,g9,macaddress," &
                            "municipal_code,barangay_code,province_code," &
                            "oth_barangay,oth_municipal,oth_province,IMAGE,a5)" &
                            " values (@etcno,@idtrans,@dteapply,@plate_no," &
                            "@mv_file_no,@cr_no,@or_no,@swicompany,@organization," &
                            "@fname,@mname,@lname,@owner_address,@swimotor,@vehicle_model," &
                            "@engine_no,@chassis_no,@make,@classification,@notype,@color," &
                            "@gross_mv_weight,@petc_accr_no,@date_first_reg,@typtrans,@typdevice," &
                            "@recstatus,@notest,@noconduct,@test_ave_d,@test_co,@test_hc,@test_co2,@TEST_O2," &
                            "@test_temp,@test_n,@rpm,@datetime_tested,@petc_result,@fuel_type,@diesel_type," &
                            "@vehicle_series,@test_purpose,@cec_number,@fld13,@retest,@reprint," &
                            "@region_code,@operator,@tesda,@fld1,@fld2,@fld3,@fld5,@fld7,@fld8,@fld9,@fld10,@mv_type," &
                            "@g1,@g2,@g3,@datetime_uploaded,@g10,@g9,@macaddress,@municipal_code,@barangay_code,@province_code,@oth_barangay," &
                            "@oth_municipal,@oth_province,@IMAGE,@a5" &
                            " );"
                    Dim sqlcmd As New SqlCommand(vsqlI, cn)

                    Dim vreprintx As Boolean = !xsreprint
                    Dim vretestx As Boolean = !xsretest
                    Dim vswimotorx As Boolean = !xsswimotor
                    Dim vswicompanyx As Boolean = !xsswicompany
                    ' A recstatus holding False is stored as 0, and any other value as 1.
                    Dim recstatus As Integer = IIf(!xsrecstatus = False, 0, 1)

                    ' Val reads the leading number of the text and ignores the rest, so "123ab"
                    ' gives 123 and "" gives 0.
                    sqlcmd.Parameters.AddWithValue("@etcno", Val(!xsgdclinic))
                    sqlcmd.Parameters.AddWithValue("@idtrans", Val(!xsidtrans))
                    sqlcmd.Parameters.AddWithValue("@dteapply", !xsdteapply)
                    sqlcmd.Parameters.AddWithValue("@plate_no", !xsplate_no)
                    sqlcmd.Parameters.AddWithValue("@mv_file_no", !xsmv_file_no)
                    sqlcmd.Parameters.AddWithValue("@cr_no", !xscr_no)
                    sqlcmd.Parameters.AddWithValue("@or_no", !xsor_no)
                    sqlcmd.Parameters.AddWithValue("@swicompany", Val(vswicompanyx))
                    sqlcmd.Parameters.AddWithValue("@organization", !xsorganization)
                    sqlcmd.Parameters.AddWithValue("@fname", !xsfname)
                    sqlcmd.Parameters.AddWithValue("@mname", !xsmname)
                    sqlcmd.Parameters.AddWithValue("@lname", !xslname)
                    sqlcmd.Parameters.AddWithValue("@owner_address", !xsowner_address)
                    sqlcmd.Parameters.AddWithValue("@swimotor", vswimotorx)
                    sqlcmd.Parameters.AddWithValue("@vehicle_model", Val(!xsvehicle_model))
                    sqlcmd.Parameters.AddWithValue("@engine_no", !xsengine_no)
                    sqlcmd.Parameters.AddWithValue("@chassis_no", !xschassis_no)
                    sqlcmd.Parameters.AddWithValue("@make", !xsmake)
                    sqlcmd.Parameters.AddWithValue("@classification", !xsclassification)
                    sqlcmd.Parameters.AddWithValue("@notype", !xsnotype)
                    sqlcmd.Parameters.AddWithValue("@color", !xscolor)
                    sqlcmd.Parameters.AddWithValue("@gross_mv_weight", !xsgross_mv_weight)
                    sqlcmd.Parameters.AddWithValue("@petc_accr_no", !xspetc_accr_no)
                    sqlcmd.Parameters.AddWithValue("@date_first_reg", !xsdate_first_reg)
                    sqlcmd.Parameters.AddWithValue("@typtrans", !xstyptrans)
                    sqlcmd.Parameters.AddWithValue("@typdevice", !xstypdevice)
                    sqlcmd.Parameters.AddWithValue("@recstatus", recstatus)
                    sqlcmd.Parameters.AddWithValue("@notest", !xsnotest)
                    sqlcmd.Parameters.AddWithValue("@noconduct", !xsnoconduct)
                    sqlcmd.Parameters.AddWithValue("@test_ave_d", Val(!xstest_ave_d))
                    sqlcmd.Parameters.AddWithValue("@test_co", Val(!xstest_co))
                    sqlcmd.Parameters.AddWithValue("@test_hc", Val(!xstest_hc))
                    sqlcmd.Parameters.AddWithValue("@test_co2", Val(!xstest_co2))
                    sqlcmd.Parameters.AddWithValue("@TEST_O2", Val(!xsTEST_O2))
                    sqlcmd.Parameters.AddWithValue("@test_temp", Val(!xstest_temp))
                    sqlcmd.Parameters.AddWithValue("@test_n", Val(!xstest_n))
                    sqlcmd.Parameters.AddWithValue("@rpm", Val(!xsrpm))

                    ' datetime_tested is given an explicit DateTime type, so the value is sent as
                    ' a date rather than a type inferred from the column object.
                    sqlcmd.Parameters.Add("@datetime_tested", SqlDbType.DateTime).Value = !xsdatetime_tested

                    sqlcmd.Parameters.AddWithValue("@petc_result", !xspetc_result)
                    sqlcmd.Parameters.AddWithValue("@fuel_type", !xsfuel_type)
                    sqlcmd.Parameters.AddWithValue("@diesel_type", !xsdiesel_type)
                    sqlcmd.Parameters.AddWithValue("@vehicle_series", !xsvehicle_series)
                    sqlcmd.Parameters.AddWithValue("@test_purpose", !xstest_purpose)
                    sqlcmd.Parameters.AddWithValue("@cec_number", !xscec_number)
                    sqlcmd.Parameters.AddWithValue("@fld13", !xsfld13)
                    sqlcmd.Parameters.AddWithValue("@retest", vretestx)
                    sqlcmd.Parameters.AddWithValue("@reprint", vreprintx)
                    sqlcmd.Parameters.AddWithValue("@region_code", !xsregion_code)
                    sqlcmd.Parameters.AddWithValue("@operator", !xsoperator)
                    sqlcmd.Parameters.AddWithValue("@tesda", !xstesda)

                    sqlcmd.Parameters.AddWithValue("@fld1", !xsfld1)
                    ' fld2 is the column GetCapping compares with the disk serial.
                    sqlcmd.Parameters.AddWithValue("@fld2", !xsfld2)
                    sqlcmd.Parameters.AddWithValue("@fld3", !xsfld3)

                    sqlcmd.Parameters.AddWithValue("@fld5", !xsfld5)
                    sqlcmd.Parameters.AddWithValue("@fld6", !xsfld6) 'PETC or TC
                    sqlcmd.Parameters.AddWithValue("@fld7", !xsfld7)
                    sqlcmd.Parameters.AddWithValue("@fld8", !xsfld8)
                    sqlcmd.Parameters.AddWithValue("@fld9", !xsfld9)
                    sqlcmd.Parameters.AddWithValue("@fld10", !xsfld10)

                    Dim vxs As String = !xsmv_type
                    ' g1 becomes -1 when xsg1 is non-empty text and 0 when it is empty. g2 and g3
                    ' map False to 0 and anything else to -1.
                    Dim vg1o As Integer = IIf(!xsg1 = "", 0, -1) ' secondary emisson

                    Dim vg2 As Integer = IIf(!xsg2 = False, 0, -1) ' Reprint
                    Dim vg3 As Integer = IIf(!xsg3 = False, 0, -1) 'LTO Sticker
                    ' g9 and g10 keep their own value unless it equals False, which also covers 0:
                    ' 250 stays 250 and 0 becomes 0. IIf evaluates both branches before choosing.
                    Dim vg4o As Integer = IIf(!xsg9 = False, 0, !xsg9) 'Payment
                    Dim vg8o As Integer = IIf(!xsg10 = False, 0, !xsg10) 'Payment

                    sqlcmd.Parameters.AddWithValue("@mv_type", !xsmv_type)

                    sqlcmd.Parameters.AddWithValue("@g1", vg1o)

                    sqlcmd.Parameters.AddWithValue("@g2", vg2)
                    sqlcmd.Parameters.AddWithValue("@g3", vg3)
                    ' datetime_uploaded takes the server's time, not the client's.
                    sqlcmd.Parameters.AddWithValue("@datetime_uploaded", Now())
                    sqlcmd.Parameters.AddWithValue("@g10", vg8o)
                    sqlcmd.Parameters.AddWithValue("@g9", vg4o)

                    sqlcmd.Parameters.AddWithValue("@macaddress", !xsmacaddress)
                    sqlcmd.Parameters.AddWithValue("@municipal_code", !xsmunicipal_code)
                    sqlcmd.Parameters.AddWithValue("@barangay_code", !xsbarangay_code)
                    sqlcmd.Parameters.AddWithValue("@province_code", !xsprovince_code)
                    sqlcmd.Parameters.AddWithValue("@oth_barangay", !xsoth_barangay)
                    sqlcmd.Parameters.AddWithValue("@oth_municipal", !xsoth_municipal)
                    ' oth_province gets the client's computer name from xComputername. GetCapping
                    ' filters and groups tests by this column and joins it to etcinfo_dtl.Machine.
                    sqlcmd.Parameters.AddWithValue("@oth_province", !xComputername)
                    sqlcmd.Parameters.AddWithValue("@image", !xstrpic)

                    sqlcmd.Parameters.AddWithValue("@a5", 0)

                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.Dispose()
                    sqlcmd.Dispose()
                    DBdisConnect1(cn)
                End With
                varret = 44

            End If
        Catch ex As Exception

        End Try
        Return varret

    End Function

    ''' <summary>
    ''' Sets the cut-off that WebLogin and UPLOADTRANS read. With xtrue True it stores the flag in
    ''' xxtrue and the date part of xdatedd in vexp2, so a value at 15:45 becomes midnight of the
    ''' same day. Passing False changes nothing, so it cannot clear a cut-off already set. The
    ''' result is always "True".
    ''' </summary>
    <WebMethod()> _
    Public Function DONE(ByVal xtrue As Boolean, ByVal xdatedd As Date) As String
        Try
            If xtrue = True Then
                xxtrue = xtrue
                vexp2 = CDate(xdatedd.ToShortDateString)
            End If
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Writes the first mvtdata row into PETCDB through an ADODB recordset on cnLocal, calling
    ''' OpenLocalConnection first. A row is added only when no record with the same plate, cec
    ''' number and TRAN_ID exists, so resending a transaction adds no second row and still reports
    ''' "44". Text columns are cut with Left to fixed widths; a 70-character last name keeps its
    ''' first 60. An exception returns its full text.
    ''' </summary>
    <WebMethod()> _
    Public Function UPLOADTRANS2(ByVal MVDS As DataSet) As String
        OpenLocalConnection()

        Dim varretval As String = ""
        Try
            'UPLOAD DATA PHASE I

            With MVDS.Tables("mvtdata").Rows(0)
                Dim rs As ADODB.Recordset = New ADODB.RecordsetClass

                Dim vreprint As Boolean = !xsreprint 'Re-Print
                Dim vretest As Boolean = !xsretest
                Dim vswimotor As Boolean = !xsswimotor
                Dim vswicompany As Boolean = !xsswicompany
                Dim recstatus As Integer = IIf(!xsrecstatus = False, 0, 1)

                ' Single quotes in the values are doubled before they go into the literals, so
                ' AB'C becomes 'AB''C' and the quote does not end the string.
                rs.Open("SELECT TOP 1 * FROM PETCDB WHERE PLATE_NO = '" & Replace(!xsplate_no & "", "'", "''") & "' AND cec_number = '" & Replace(!xscec_number & "", "'", "''") & "' and TRAN_ID  = '" & Replace(!xsidtrans & "", "'", "''") & "' ", cnLocal, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockPessimistic)


                ' With a static cursor, RecordCount gives the number of rows fetched, so 0 means
                ' the transaction is new.
                If rs.RecordCount = 0 Then
                    rs.AddNew()

                    rs.Fields("lname").Value = Left(!xslname, 60)
                    rs.Fields("mname").Value = Left(!xsmname, 50)

                    rs.Fields("fname").Value = Left(!xsfname, 50)
                    rs.Fields("swicompany").Value = Val(vswicompany)
                    rs.Fields("organization").Value = Left(!xsorganization, 75)

                    rs.Fields("plate_no").Value = !xsplate_no
                    rs.Fields("mv_file_no").Value = Left(!xsmv_file_no, 15)
                    rs.Fields("chassis_no").Value = Left(!xschassis_no, 40)
                    rs.Fields("engine_no").Value = Left(!xsengine_no, 40)

                    rs.Fields("mv_type").Value = Left(!xsmv_type, 40)
                    rs.Fields("make").Value = Left(!xsmake, 50)
                    rs.Fields("fuel_type").Value = Left(!xsfuel_type, 10)
                    rs.Fields("color").Value = Left(!xscolor, 10)

                    rs.Fields("classification").Value = Left(!xsclassification, 35)
                    rs.Fields("vehicle_model").Value = Val(!xsvehicle_model)
                    rs.Fields("vehicle_series").Value = Left(!xsvehicle_series, 20)
                    rs.Fields("date_first_reg").Value = !xsdate_first_reg
                    rs.Fields("cr_no").Value = Left(!xscr_no, 30)

                    rs.Fields("or_no").Value = Left(!xsor_no, 30)
                    rs.Fields("or_type").Value = ""
                    rs.Fields("cec_number").Value = Left(!xscec_number, 25)
                    rs.Fields("petc_accr_no").Value = Left(!xspetc_accr_no, 50)

                    rs.Fields("datetime_tested").Value = !xsdatetime_tested

                    rs.Fields("test_purpose").Value = Left(!xstest_purpose, 50)
                    Dim varetcint As String = ""
                    Dim CN4 As New SqlConnection
                    ' The station's etcint is fetched from ETCINFO over the SQL Server connection
                    ' and stored as PETC_CODE. An unknown station or a failed connection leaves it
                    ' empty.
                    If DBConnect1(CN4) Then
                        Dim sql As String = "SELECT * FROM ETCINFO WHERE etcno =@etcno;"
                        Dim cmdx As New SqlCommand(sql, CN4)
                        cmdx.Parameters.AddWithValue("@etcno", Val(!xsgdclinic))
                        Dim dr As SqlDataReader
                        dr = cmdx.ExecuteReader()
                        dr.Read()
                        If dr.HasRows Then
                            varetcint = dr.Item("etcint").ToString
                        Else
                            varetcint = ""
                        End If
                        dr.Close()
                        cmdx.Dispose()
                        DBdisConnect1(CN4)
                    End If
                    rs.Fields("test_ave_d").Value = Val(!xstest_ave_d)
                    rs.Fields("test_co").Value = Val(!xstest_co)
                    rs.Fields("test_hc").Value = Val(!xstest_hc)
                    rs.Fields("TEST_O2").Value = Val(!xsTEST_O2)
                    rs.Fields("test_co2").Value = Val(!xstest_co2)
                    rs.Fields("rpm").Value = Val(!xsrpm)
                    rs.Fields("petc_result").Value = !xspetc_result
                    rs.Fields("region_code").Value = !xsregion_code
                    rs.Fields("DISTRICT_CODE").Value = DBNull.Value
                    rs.Fields("owner_address").Value = Left(!xsowner_address, 100)
                    rs.Fields("BODY_TYPE").Value = DBNull.Value

                    rs.Fields("diesel_type").Value = Left(!xsdiesel_type, 1)
                    rs.Fields("gross_mv_weight").Value = Left(!xsgross_mv_weight, 10)

                    Dim varfld1 As String = !xsfld1

                    rs.Fields("TESDA").Value = Left(!xsTESDA, 25)
                    rs.Fields("TECHNICIAN").Value = Left(!xsoperator, 50)


                    rs.Fields("reprint").Value = vreprint 'Re-Print

                    rs.Fields("retest").Value = vretest

                    rs.Fields("REBUILT").Value = !xsfld8

                    ' TRAN_ID is stored as a number through Val, while the duplicate check above
                    ' compares it as quoted text.
                    rs.Fields("TRAN_ID").Value = Val(!xsidtrans)
                    rs.Fields("STATUSCODE").Value = DBNull.Value
                    rs.Fields("STATUSDESC").Value = DBNull.Value
                    rs.Fields("DENR_RESULT").Value = DBNull.Value
                    rs.Fields("DATETIME_UPLOADED").Value = Now()
                    rs.Fields("AUTHENTICATION_NO").Value = DBNull.Value

                    rs.Fields("REMARKS").Value = DBNull.Value
                    rs.Fields("GAMMAID").Value = DBNull.Value
                    rs.Fields("IMAGE_FILENAME").Value = !xsimage
                    rs.Fields("PETC_CODE").Value = varetcint
                    rs.Fields("TERMINALNO").Value = 0
                    rs.Fields("REQUESTSTATUS").Value = 0
                    rs.Fields("EMISSIONDEVICE").Value = 0
                    rs.Fields("SWICATALYTIC").Value = 0
                    rs.Fields("PAYMENTTYPE").Value = DBNull.Value
                    rs.Fields("PETCDISCOUNT").Value = DBNull.Value
                    rs.Fields("PETCREFUND").Value = DBNull.Value
                    ' New rows start with UPLOADED 1 and DOWNLOADED 0, and their status, DENR
                    ' result and authentication fields are null.
                    rs.Fields("UPLOADED").Value = 1
                    rs.Fields("DOWNLOADED").Value = 0

                    rs.Fields("PETC_DATE_INSERTED").Value = !xsdteapply
                    rs.Fields("SWI_MOTOR").Value = IIf(vswimotor = False, 0, 1)

                    ' COMPUTERNAME comes from xsOth_province here, whereas UPLOADTRANS takes the
                    ' computer name from xComputername.
                    rs.Fields("COMPUTERNAME").Value = !xsOth_province
                    rs.Fields("TEMP_NO").Value = !xstempno
                    rs.Fields("CAPTURE_PICTURE").Value = !xstrpic

                    ' Update writes the new row to PETCDB; nothing is saved if an exception comes
                    ' before this call.
                    rs.Update()
                End If

            End With

            varretval = 44

        Catch ex As Exception
            varretval = ex.ToString
        End Try
        Return varretval

    End Function

    ''' <summary>
    ''' Returns the name stored in TBLITNAME for a station. It gives " No title", with its leading
    ''' space, when there is none; "" when the connection fails; and "False" on an exception. If
    ''' several rows match, only the first one read is used.
    ''' </summary>
    <WebMethod()> _
    Public Function ITNAME(ByVal ETCNO As String) As String
        Dim varResult As String = ""
        Dim cn As New SqlConnection
        Try
            If DBConnect1(cn) Then
                Dim s As String = "SELECT * FROM TBLITNAME WHERE etcno =@etcno;"
                Dim c As New SqlCommand(s, cn)
                c.Parameters.AddWithValue("@etcno", ETCNO.Trim)
                Dim dr As SqlDataReader
                dr = c.ExecuteReader()
                dr.Read()
                If dr.HasRows Then
                    varResult = dr.Item("name").ToString
                Else
                    varResult = " No title"
                End If
                dr.Close()
                c.Dispose()
                DBdisConnect1(cn)
            End If
        Catch ex As Exception
            ret = ex.Message
            varResult = False
        End Try
        Return varResult
    End Function

    ''' <summary>
    ''' Checks a username and password pair against users and returns the stored username on a
    ''' match, otherwise an empty string; both inputs are trimmed first. The connection comes from
    ''' MyCon1 and is then passed to DBConnect1. An exception's message goes to ret, and the caller
    ''' sees an empty string, the same as a failed match.
    ''' </summary>
    <WebMethod()> _
   Public Function GetAccess(ByVal User As String, ByVal Password As String) As String
        Dim varValue As String = ""
        Try
            Dim vsql As String = ""
            Dim cnSQL As SqlConnection = MyCon1()
            If DBConnect1(cnSQL) Then
                vsql = "SELECT TOP 1  username, dbo.users.password" & _
                                 " from users WHERE  users.username = @username" & _
                                " and users.password = @password"
                Dim cmd3 As New SqlCommand(vsql, cnSQL)

                cmd3.Parameters.AddWithValue("@username", User.Trim)
                cmd3.Parameters.AddWithValue("@password", Password.Trim)
                Dim dr2 As SqlDataReader

                dr2 = cmd3.ExecuteReader()
                dr2.Read()
                If dr2.HasRows Then
                    varValue = dr2.Item("username").ToString
                End If
                dr2.Close()
                cmd3.Dispose()
                DBdisConnect1(cnSQL)
            End If
        Catch ex As Exception
            ret = ex.Message
        End Try
        Return varValue
    End Function
    ''' <summary>
    ''' Builds a three-part access answer, "config|machine|windows", for a computer at a station.
    ''' Pass 1 reads tblconfig: ISDISABLED -1 gives the code-6 denial text, anything else gives 0.
    ''' IsWindowsDisabled -1 becomes -4, 0 becomes -2, and other values pass through. Pass 2 reads
    ''' the Disabled value of the computer's tblconfig_dtl row, or 3 when there is none. An enabled
    ''' station with IsWindowsDisabled 0 and no machine row gives "0|3|-2".
    ''' </summary>
    <WebMethod()> _
    Public Function ACCESS_LEVEL(ByVal Computername As String, ByVal ETCNO As String) As String
        'Vcount = 1 user config level
        'Vcount = 2 machine config
        Dim varResult As String = ""
        Try
            Dim vcount As Integer = 0
            Dim cn As New SqlConnection
            Dim vlevelconfig As String = ""
            Dim vlevelmachineconfig As String = ""
            Dim vlevelwin As String = ""

            If DBConnect1(cn) Then

                vcount = 0
                ' Pass 0 only builds the empty "||" answer. The order matters because pass 2
                ' composes the final text from the values pass 1 left behind.
                For vcount = 0 To 2
                    Dim s As String = ""
                    If vcount = 1 Then
                        s = "SELECT TOP 1  * from tblconfig" & _
                                " WHERE tblConfig.etcno = @ETCNO"
                        Dim c As New SqlCommand(s, cn)
                        c.Parameters.AddWithValue("@etcno", ETCNO.Trim)
                        Dim dr As SqlDataReader
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            If dr.Item("ISDISABLED").ToString = "-1" Then
                                varResult = 6 & "|Access Denied..Pls. Contact CCare!!!"
                                vlevelconfig = varResult
                            Else
                                varResult = 0
                                vlevelconfig = varResult
                            End If
                            If dr.Item("IsWindowsDisabled").ToString = "-1" Then
                                vlevelwin = IIf(dr.Item("IsWindowsDisabled").ToString = "-1", "-4", dr.Item("IsWindowsDisabled").ToString)
                            Else
                                vlevelwin = IIf(dr.Item("IsWindowsDisabled").ToString = "0", "-2", dr.Item("IsWindowsDisabled").ToString)
                            End If
                        Else
                            ' This text is overwritten at the end of the pass, so an unknown
                            ' station comes back with an empty first part, for example "|3|" when
                            ' the machine row is also missing.
                            varResult = 1 & "Access Denied... Invalid Users..Pls. Register!!!"
                        End If
                        dr.Close()
                        c.Dispose()
                    ElseIf vcount = 2 Then
                        s = "SELECT TOP 1 * from tblconfig_dtl" & _
                                " WHERE tblconfig_dtl.Computername = @Computername " & _
                                " and tblConfig_dtl.etcno = @ETCNO"
                        Dim c As New SqlCommand(s, cn)
                        c.Parameters.AddWithValue("@Computername", Computername.Trim)
                        c.Parameters.AddWithValue("@etcno", ETCNO.Trim)
                        Dim dr As SqlDataReader
                        dr = c.ExecuteReader()
                        dr.Read()
                        If dr.HasRows Then
                            varResult = dr.Item("Disabled").ToString
                            vlevelmachineconfig = varResult

                        Else
                            vlevelmachineconfig = "3"
                        End If
                        varResult = vlevelconfig & "|" & vlevelmachineconfig & "|" & vlevelwin

                        dr.Close()
                        c.Dispose()
                    End If
                    varResult = vlevelconfig & "|" & vlevelmachineconfig & "|" & vlevelwin
                Next
                DBdisConnect1(cn)
            Else
                ' A connection failure returns "False"; an exception returns its message text.
                varResult = False
            End If

        Catch ex As Exception
            Return ex.Message
        End Try

        Return varResult
    End Function

    ''' <summary>
    ''' Stores the photo described by the first mvtdata2 row in tblphoto over the DBConnectPhoto
    ''' connection and returns "43" on success. GetIMAGE later reads the newest of these rows by
    ''' station, transaction id and plate. An exception returns its message, and a connection
    ''' failure returns an empty string.
    ''' </summary>
    <WebMethod()> _
    Public Function UPLOADPICTURES(ByVal MVDS2 As DataSet) As String
        Dim varretval As String = ""
        Dim cn As New SqlConnection
        Try

            If DBConnectPhoto(cn) Then


                With MVDS2.Tables("mvtdata2").Rows(0)

                    Dim vsql As String = ""
                    vsql = "INSERT INTO tblphoto(numplate, etcno, idtrans, strPic, dteCreated, picpath, a1, a2,cec) VALUES(@numplate, @etcno, @idtrans, @strPic, @dteCreated, @picpath, @a1, @a2,@cec);"

                    Dim sqlcmd As New SqlCommand(vsql, cn)

                    sqlcmd.Parameters.AddWithValue("@numplate", !x1numplate)
                    sqlcmd.Parameters.AddWithValue("@etcno", !x1etcno)
                    sqlcmd.Parameters.AddWithValue("@idtrans", !X1idtrans)
                    sqlcmd.Parameters.AddWithValue("@strpic", !xstrpic)
                    sqlcmd.Parameters.AddWithValue("@dtecreated", !xdtecreated)
                    sqlcmd.Parameters.AddWithValue("@picpath", !xpicpath)
                    sqlcmd.Parameters.AddWithValue("@a1", !xa1)
                    sqlcmd.Parameters.AddWithValue("@a2", !xa2)
                    ' Reading xcecno raises an exception when the uploaded table has no such
                    ' column, so such uploads still insert a row, with cec set to "X".
                    Try
                        sqlcmd.Parameters.AddWithValue("@cec", !xcecno)
                    Catch ex As Exception
                        sqlcmd.Parameters.AddWithValue("@cec", "X")
                    End Try


                    sqlcmd.ExecuteNonQuery()
                    sqlcmd.Dispose()
                    varretval = 43

                End With

                DBdisConnectPhoto(cn)

            End If
        Catch ex As Exception
            varretval = ex.Message
        End Try
        Return varretval

    End Function

    ''' <summary>
    ''' Looks up a vehicle by plate or MV file number across several sources in turn and returns the
    ''' first hit as 23 pipe-separated fields. Two lto lookups come first and return at once on a
    ''' hit. Then come ALLDATA over DBConnect3, ALLDATA over DBConnect7, and finally QF. "11" means
    ''' QF was reached and had no record, and "20" means the DBConnect3 connection failed. An
    ''' exception returns whatever had been set.
    ''' </summary>
    <WebMethod()> _
    Public Function Get_PLATE_SEARCH(ByVal numplate As String) As String
        Dim retvarnum As String = ""

        Try

            Dim sql3 As String = ""
            Dim cn As New SqlConnection

            If MysqlDBConnect(cn) = True Then
                sql3 = "select  top 1 * from lto where plate_no = @numplate ORDER BY RECID DESC"
                ' Nine or more characters select the MV_FILE_NO column; eight or fewer select
                ' plate_no. A 7-character plate and a 15-character file number are told apart this
                ' way.
                If Len(numplate) > 8 Then
                    sql3 = "select  top 1 * from lto where MV_FILE_NO = @numplate ORDER BY RECID DESC"
                Else
                    sql3 = "select  top 1 * from lto where plate_no = @numplate ORDER BY RECID DESC"
                End If


                Dim cmd3 As New SqlClient.SqlCommand(sql3, cn)
                cmd3.Parameters.AddWithValue("@numplate", If(numplate, ""))

                Dim dr3 As SqlClient.SqlDataReader
                dr3 = cmd3.ExecuteReader()
                dr3.Read()

                If dr3.HasRows Then
                    Dim LNAME As String = "0"
                    Dim FNAME As String = "0"
                    Dim MNAME As String = "0"
                    Dim mvte As String = ""
                    Dim CHASSIS_NO As String = ""
                    Dim ENGINE_NO As String = ""

                    Dim MV_FILE_NO As String = ""
                    Dim MVOWNER As String = ""
                    Dim PLATE_NO As String = ""
                    Dim MAKE As String = ""
                    Dim FUEL As String = ""
                    Dim COLOR As String = ""
                    Dim Classification As String = ""
                    Dim YearModel As String = ""
                    Dim NETC As String = ""
                    Dim FIRSTREGDTE As String = ""
                    Dim CRNO As String = ""
                    Dim ORNO As String = ""
                    Dim BODYTYP As String = ""
                    Dim REBUILID As String = ""
                    Dim NETCAP As String = ""
                    Dim GMVW As String = ""
                    Dim VMOTFNAME As String = ""
                    Dim Originalfullname As String = ""


                    ' Each field is trimmed, and an empty value becomes "0", so empty columns from
                    ' a found record come back as 0.
                    MVOWNER = IIf(dr3.Item("mv_owner").ToString.Trim = vbNullString, "0", dr3.Item("mv_owner").ToString.Trim)
                    PLATE_NO = IIf(dr3.Item("PLATE_NO").ToString.Trim = vbNullString, "0", dr3.Item("PLATE_NO").ToString.Trim)
                    MV_FILE_NO = IIf(dr3.Item("MV_FILE_NO").ToString.Trim = vbNullString, "0", dr3.Item("MV_FILE_NO").ToString.Trim)
                    CHASSIS_NO = IIf(dr3.Item("chassis_no").ToString.Trim = vbNullString, "0", dr3.Item("chassis_no").ToString.Trim)
                    ENGINE_NO = IIf(dr3.Item("engine_no").ToString.Trim = vbNullString, "0", dr3.Item("engine_no").ToString.Trim)
                    ' This source gives no vehicle type, series, body type or registration papers,
                    ' so those fields get the fixed placeholders NI or 0. The first registration
                    ' date is built from the year model: year model Y gives "1/1/Y".
                    mvte = "NI" '"Motor Vehicle type is not available"
                    MAKE = IIf(dr3.Item("make").ToString.Trim = vbNullString, "0", dr3.Item("make").ToString.Trim)
                    FUEL = IIf(dr3.Item("fuel_type").ToString.Trim = vbNullString, "0", dr3.Item("fuel_type").ToString.Trim)
                    COLOR = IIf(dr3.Item("color").ToString.Trim = vbNullString, "0", dr3.Item("color").ToString.Trim)
                    Classification = IIf(dr3.Item("Classification").ToString.Trim = vbNullString, "0", dr3.Item("Classification").ToString.Trim)
                    YearModel = IIf(dr3.Item("year_model").ToString.Trim = vbNullString, "0", dr3.Item("year_model").ToString.Trim)
                    NETC = "NI" 'Not Indicated
                    FIRSTREGDTE = "1/1/" & YearModel
                    CRNO = "0"
                    ORNO = "0"
                    BODYTYP = "NI" 'Body Type is not available
                    REBUILID = "0"
                    NETCAP = "0"
                    GMVW = "0"
                    VMOTFNAME = ""

                    Originalfullname = ""
                    Originalfullname = Trim(dr3.Item("mv_owner").ToString.Trim)
                    VMOTFNAME = "YES"


                    ' Field order: owner flag, last name, first name, middle name, owner or
                    ' organization, plate, MV file number, chassis, engine, vehicle type, make,
                    ' fuel, color, classification, year model, series, first registration, CR, OR,
                    ' body type, rebuilt, net capacity, gross weight. An lto hit starts with YES,
                    ' carries the owner as one text in the fifth field, and has 0 in the three
                    ' name fields.
                    Return VMOTFNAME & "|" & LNAME & "|" & FNAME & "|" & MNAME & "|" & MVOWNER & "|" & _
                           PLATE_NO & "|" & MV_FILE_NO & "|" & CHASSIS_NO & "|" & ENGINE_NO & "|" & mvte & "|" & _
                           MAKE & "|" & FUEL & "|" & COLOR & "|" & Classification & "|" & YearModel & "|" & _
                           NETC & "|" & FIRSTREGDTE & "|" & CRNO & "|" & ORNO & "|" & BODYTYP & "|" & REBUILID & "|" & _
                           NETCAP & "|" & GMVW

                End If

                dr3.Close()

            End If

            Dim cnMysql As New MySqlConnection
            ' A second lto attempt, with the same query and result layout, made when
            ' MySqlDBConnectMysql reports success.
            If MySqlDBConnectMysql(cnMysql) = True Then
                sql3 = "select  top 1 * from lto where plate_no = @numplate ORDER BY RECID DESC"
                If Len(numplate) > 8 Then
                    sql3 = "select  top 1 * from lto where MV_FILE_NO = @numplate ORDER BY RECID DESC"
                Else
                    sql3 = "select  top 1 * from lto where plate_no = @numplate ORDER BY RECID DESC"
                End If


                Dim cmd3 As New SqlClient.SqlCommand(sql3, cn)
                cmd3.Parameters.AddWithValue("@numplate", If(numplate, ""))

                Dim dr3 As SqlClient.SqlDataReader
                dr3 = cmd3.ExecuteReader()
                dr3.Read()

                If dr3.HasRows Then
                    Dim LNAME As String = "0"
                    Dim FNAME As String = "0"
                    Dim MNAME As String = "0"
                    Dim mvte As String = ""
                    Dim CHASSIS_NO As String = ""
                    Dim ENGINE_NO As String = ""

                    Dim MV_FILE_NO As String = ""
                    Dim MVOWNER As String = ""
                    Dim PLATE_NO As String = ""
                    Dim MAKE As String = ""
                    Dim FUEL As String = ""
                    Dim COLOR As String = ""
                    Dim Classification As String = ""
                    Dim YearModel As String = ""
                    Dim NETC As String = ""
                    Dim FIRSTREGDTE As String = ""
                    Dim CRNO As String = ""
                    Dim ORNO As String = ""
                    Dim BODYTYP As String = ""
                    Dim REBUILID As String = ""
                    Dim NETCAP As String = ""
                    Dim GMVW As String = ""
                    Dim VMOTFNAME As String = ""

                    Dim Originalfullname As String = ""


                    MVOWNER = IIf(dr3.Item("mv_owner").ToString.Trim = vbNullString, "0", dr3.Item("mv_owner").ToString.Trim)
                    PLATE_NO = IIf(dr3.Item("PLATE_NO").ToString.Trim = vbNullString, "0", dr3.Item("PLATE_NO").ToString.Trim)
                    MV_FILE_NO = IIf(dr3.Item("MV_FILE_NO").ToString.Trim = vbNullString, "0", dr3.Item("MV_FILE_NO").ToString.Trim)
                    CHASSIS_NO = IIf(dr3.Item("chassis_no").ToString.Trim = vbNullString, "0", dr3.Item("chassis_no").ToString.Trim)
                    ENGINE_NO = IIf(dr3.Item("engine_no").ToString.Trim = vbNullString, "0", dr3.Item("engine_no").ToString.Trim)
                    mvte = "NI" '"Motor Vehicle type is not available"
                    MAKE = IIf(dr3.Item("make").ToString.Trim = vbNullString, "0", dr3.Item("make").ToString.Trim)
                    FUEL = IIf(dr3.Item("fuel_type").ToString.Trim = vbNullString, "0", dr3.Item("fuel_type").ToString.Trim)
                    COLOR = IIf(dr3.Item("color").ToString.Trim = vbNullString, "0", dr3.Item("color").ToString.Trim)
                    Classification = IIf(dr3.Item("Classification").ToString.Trim = vbNullString, "0", dr3.Item("Classification").ToString.Trim)
                    YearModel = IIf(dr3.Item("year_model").ToString.Trim = vbNullString, "0", dr3.Item("year_model").ToString.Trim)
                    NETC = "NI" 'Not Indicated
                    FIRSTREGDTE = "1/1/" & YearModel
                    CRNO = "0"
                    ORNO = "0"
                    BODYTYP = "NI" 'Body Type is not available
                    REBUILID = "0"
                    NETCAP = "0"
                    GMVW = "0"
                    VMOTFNAME = ""

                    Originalfullname = ""
                    Originalfullname = Trim(dr3.Item("mv_owner").ToString.Trim)
                    VMOTFNAME = "YES"


                    Return VMOTFNAME & "|" & LNAME & "|" & FNAME & "|" & MNAME & "|" & MVOWNER & "|" & _
                           PLATE_NO & "|" & MV_FILE_NO & "|" & CHASSIS_NO & "|" & ENGINE_NO & "|" & mvte & "|" & _
                           MAKE & "|" & FUEL & "|" & COLOR & "|" & Classification & "|" & YearModel & "|" & _
                           NETC & "|" & FIRSTREGDTE & "|" & CRNO & "|" & ORNO & "|" & BODYTYP & "|" & REBUILID & "|" & _
                           NETCAP & "|" & GMVW

                End If

                dr3.Close()

            End If

            Dim sql4 As String = ""
            Dim VRET As Integer = 0
            Dim cnC As New SqlConnection
            If DBConnect3(cnC) Then
                VRET = 0
                ' VRET steps through the fallback sources: 1 is ALLDATA on cnC, 2 is ALLDATA on
                ' its own DBConnect7 connection, and 3 is QF; 0 and 4 do nothing. A hit ends the
                ' loop with Exit For, and a miss at step 3 ends it with "11".
                For VRET = 0 To 4

                    If VRET = 1 Then
                        If Len(numplate) > 8 Then
                            sql4 = "select TOP 1 * from ALLDATA where MV_FILE_NO = @numplate ORDER BY recid"
                        Else
                            sql4 = "select TOP 1 * from ALLDATA where PLATE_NO = @numplate ORDER BY recid"
                        End If

                        Dim cmd3 As New SqlClient.SqlCommand(sql4, cnC)
                        cmd3.Parameters.AddWithValue("@numplate", If(numplate, ""))

                        Dim dr3 As SqlClient.SqlDataReader
                        dr3 = cmd3.ExecuteReader()
                        dr3.Read()
                        If dr3.HasRows Then

                            Dim LNAME As String = ""
                            Dim FNAME As String = ""
                            Dim MNAME As String = ""
                            Dim ORGANIZATION As String = ""
                            Dim PLATE_NO As String = ""
                            Dim MV_FILE_NO As String = ""
                            Dim CHASSIS_NO As String = ""
                            Dim ENGINE_NO As String = ""
                            Dim MVTYPE As String = ""
                            Dim MAKE As String = ""
                            Dim FUEL As String = ""
                            Dim COLOR As String = ""
                            Dim Classification As String = ""
                            Dim YearModel As String = ""
                            Dim NETC As String = ""
                            Dim FIRSTREGDTE As String = ""
                            Dim CRNO As String = ""
                            Dim ORNO As String = ""
                            Dim BODYTYP As String = ""
                            Dim REBUILID As String = ""
                            Dim NETCAP As String = ""
                            Dim GMVW As String = ""
                            Dim VMOTFNAME As String = ""
                            Dim VMOTFFullname As String = ""
                            Dim Originalfullname As String = ""


                            LNAME = IIf(dr3.Item("LNAME").ToString.Trim = vbNullString, "0", dr3.Item("LNAME").ToString.Trim)
                            FNAME = IIf(dr3.Item("FNAME").ToString.Trim = vbNullString, "0", dr3.Item("FNAME").ToString.Trim)
                            MNAME = IIf(dr3.Item("MNAME").ToString.Trim = vbNullString, "0", dr3.Item("MNAME").ToString.Trim)
                            ORGANIZATION = IIf(dr3.Item("ORGANIZATION").ToString.Trim = vbNullString, "0", dr3.Item("ORGANIZATION").ToString.Trim)
                            PLATE_NO = IIf(dr3.Item("PLATE_NO").ToString.Trim = vbNullString, "0", dr3.Item("PLATE_NO").ToString.Trim)
                            MV_FILE_NO = IIf(dr3.Item("MV_FILE_NO").ToString.Trim = vbNullString, "0", dr3.Item("MV_FILE_NO").ToString.Trim)
                            CHASSIS_NO = IIf(dr3.Item("chassis_no").ToString.Trim = vbNullString, "0", dr3.Item("chassis_no").ToString.Trim)
                            ENGINE_NO = IIf(dr3.Item("engine_no").ToString.Trim = vbNullString, "0", dr3.Item("engine_no").ToString.Trim)
                            MVTYPE = IIf(dr3.Item("mv_type").ToString.Trim = vbNullString, "0", dr3.Item("mv_type").ToString.Trim)
                            MAKE = IIf(dr3.Item("make").ToString.Trim = vbNullString, "0", dr3.Item("make").ToString.Trim)
                            FUEL = IIf(dr3.Item("fuel_type").ToString.Trim = vbNullString, "0", dr3.Item("fuel_type").ToString.Trim)
                            COLOR = IIf(dr3.Item("color").ToString.Trim = vbNullString, "0", dr3.Item("color").ToString.Trim)
                            Classification = IIf(dr3.Item("Classification").ToString.Trim = vbNullString, "0", dr3.Item("Classification").ToString.Trim)
                            YearModel = IIf(dr3.Item("vehicle_model").ToString.Trim = vbNullString, "0", dr3.Item("vehicle_model").ToString.Trim)
                            NETC = IIf(dr3.Item("Vehicle_series").ToString.Trim = vbNullString, "0", dr3.Item("Vehicle_series").ToString.Trim)
                            FIRSTREGDTE = IIf(dr3.Item("DATE_FIRST_REG").ToString.Trim = vbNullString, "0", dr3.Item("DATE_FIRST_REG").ToString.Trim)
                            CRNO = IIf(dr3.Item("cr_no").ToString.Trim = vbNullString, "0", dr3.Item("cr_no").ToString.Trim)
                            ORNO = IIf(dr3.Item("or_no").ToString = vbNullString, "0", dr3.Item("or_no").ToString.Trim)
                            BODYTYP = IIf(dr3.Item("body_type").ToString.Trim = vbNullString, "0", dr3.Item("body_type").ToString.Trim)
                            REBUILID = IIf(dr3.Item("rebuilt").ToString.Trim = vbNullString, "0", dr3.Item("rebuilt").ToString.Trim)
                            NETCAP = IIf(dr3.Item("net_mv_capacity").ToString.Trim = vbNullString, "0", dr3.Item("net_mv_capacity").ToString.Trim)
                            GMVW = IIf(dr3.Item("GROSS_MV_WEIGHT").ToString.Trim = vbNullString, "0", dr3.Item("GROSS_MV_WEIGHT").ToString.Trim)
                            VMOTFNAME = ""
                            VMOTFFullname = ""
                            ' An empty FNAME marks the record as owned by an organization, and the
                            ' flag becomes YES; a person's record gets NO.
                            If dr3.Item("FNAME").ToString.Trim = vbNullString Then
                                VMOTFFullname = Trim(dr3.Item("ORGANIZATION").ToString.Trim)
                                VMOTFNAME = "YES"
                            Else
                                VMOTFNAME = "NO"
                                Originalfullname = ""
                                If Not dr3.Item("MNAME").ToString.Trim = vbNullString Then
                                    Originalfullname = Mid((dr3.Item("MNAME").ToString.Trim), 1, 1) & "."

                                End If
                                VMOTFFullname = dr3.Item("FNAME").ToString.Trim & "|" & Originalfullname & "|" & dr3.Item("LNAME").ToString.Trim

                            End If

                            ' Uses the same 23-field layout as the lto result, but fills the
                            ' separate name fields, organization, vehicle type and registration
                            ' data from the record.
                            retvarnum = VMOTFNAME & "|" & LNAME & "|" & FNAME & "|" & MNAME & "|" & ORGANIZATION & "|" & _
                                   PLATE_NO & "|" & MV_FILE_NO & "|" & CHASSIS_NO & "|" & ENGINE_NO & "|" & MVTYPE & "|" & _
                                   MAKE & "|" & FUEL & "|" & COLOR & "|" & Classification & "|" & YearModel & "|" & _
                                   NETC & "|" & FIRSTREGDTE & "|" & CRNO & "|" & ORNO & "|" & BODYTYP & "|" & REBUILID & "|" & _
                                   NETCAP & "|" & GMVW

                            Exit For

                        End If

                        ' A miss closes the reader and lets the loop move on to the next source.
                        dr3.Close()

                    ElseIf VRET = 2 Then

                        Dim cnCxl As New SqlConnection
                        If DBConnect7(cnCxl) = True Then
                            If Len(numplate) > 8 Then
                                sql4 = "select TOP 1 * from ALLDATA where MV_FILE_NO = @numplate ORDER BY recid"
                            Else
                                sql4 = "select TOP 1 * from ALLDATA where PLATE_NO = @numplate ORDER BY recid"
                            End If

                            Dim cmd3 As New SqlClient.SqlCommand(sql4, cnCxl)
                            cmd3.Parameters.AddWithValue("@numplate", If(numplate, ""))

                            Dim dr3 As SqlClient.SqlDataReader
                            dr3 = cmd3.ExecuteReader()
                            dr3.Read()
                            If dr3.HasRows Then

                                Dim LNAME As String = ""
                                Dim FNAME As String = ""
                                Dim MNAME As String = ""
                                Dim ORGANIZATION As String = ""
                                Dim PLATE_NO As String = ""
                                Dim MV_FILE_NO As String = ""
                                Dim CHASSIS_NO As String = ""
                                Dim ENGINE_NO As String = ""
                                Dim MVTYPE As String = ""
                                Dim MAKE As String = ""
                                Dim FUEL As String = ""
                                Dim COLOR As String = ""
                                Dim Classification As String = ""
                                Dim YearModel As String = ""
                                Dim NETC As String = ""
                                Dim FIRSTREGDTE As String = ""
                                Dim CRNO As String = ""
                                Dim ORNO As String = ""
                                Dim BODYTYP As String = ""
                                Dim REBUILID As String = ""
                                Dim NETCAP As String = ""
                                Dim GMVW As String = ""
                                Dim VMOTFNAME As String = ""
                                Dim VMOTFFullname As String = ""
                                Dim Originalfullname As String = ""


                                LNAME = IIf(dr3.Item("LNAME").ToString.Trim = vbNullString, "0", dr3.Item("LNAME").ToString.Trim)
                                FNAME = IIf(dr3.Item("FNAME").ToString.Trim = vbNullString, "0", dr3.Item("FNAME").ToString.Trim)
                                MNAME = IIf(dr3.Item("MNAME").ToString.Trim = vbNullString, "0", dr3.Item("MNAME").ToString.Trim)
                                ORGANIZATION = IIf(dr3.Item("ORGANIZATION").ToString.Trim = vbNullString, "0", dr3.Item("ORGANIZATION").ToString.Trim)
                                PLATE_NO = IIf(dr3.Item("PLATE_NO").ToString.Trim = vbNullString, "0", dr3.Item("PLATE_NO").ToString.Trim)
                                MV_FILE_NO = IIf(dr3.Item("MV_FILE_NO").ToString.Trim = vbNullString, "0", dr3.Item("MV_FILE_NO").ToString.Trim)
                                CHASSIS_NO = IIf(dr3.Item("chassis_no").ToString.Trim = vbNullString, "0", dr3.Item("chassis_no").ToString.Trim)
                                ENGINE_NO = IIf(dr3.Item("engine_no").ToString.Trim = vbNullString, "0", dr3.Item("engine_no").ToString.Trim)
                                MVTYPE = IIf(dr3.Item("mv_type").ToString.Trim = vbNullString, "0", dr3.Item("mv_type").ToString.Trim)
                                MAKE = IIf(dr3.Item("make").ToString.Trim = vbNullString, "0", dr3.Item("make").ToString.Trim)
                                FUEL = IIf(dr3.Item("fuel_type").ToString.Trim = vbNullString, "0", dr3.Item("fuel_type").ToString.Trim)
                                COLOR = IIf(dr3.Item("color").ToString.Trim = vbNullString, "0", dr3.Item("color").ToString.Trim)
                                Classification = IIf(dr3.Item("Classification").ToString.Trim = vbNullString, "0", dr3.Item("Classification").ToString.Trim)
                                YearModel = IIf(dr3.Item("vehicle_model").ToString.Trim = vbNullString, "0", dr3.Item("vehicle_model").ToString.Trim)
                                NETC = IIf(dr3.Item("Vehicle_series").ToString.Trim = vbNullString, "0", dr3.Item("Vehicle_series").ToString.Trim)
                                FIRSTREGDTE = IIf(dr3.Item("DATE_FIRST_REG").ToString.Trim = vbNullString, "0", dr3.Item("DATE_FIRST_REG").ToString.Trim)
                                CRNO = IIf(dr3.Item("cr_no").ToString.Trim = vbNullString, "0", dr3.Item("cr_no").ToString.Trim)
                                ORNO = IIf(dr3.Item("or_no").ToString = vbNullString, "0", dr3.Item("or_no").ToString.Trim)
                                BODYTYP = IIf(dr3.Item("body_type").ToString.Trim = vbNullString, "0", dr3.Item("body_type").ToString.Trim)
                                REBUILID = IIf(dr3.Item("rebuilt").ToString.Trim = vbNullString, "0", dr3.Item("rebuilt").ToString.Trim)
                                NETCAP = IIf(dr3.Item("net_mv_capacity").ToString.Trim = vbNullString, "0", dr3.Item("net_mv_capacity").ToString.Trim)
                                GMVW = IIf(dr3.Item("GROSS_MV_WEIGHT").ToString.Trim = vbNullString, "0", dr3.Item("GROSS_MV_WEIGHT").ToString.Trim)
                                VMOTFNAME = ""
                                VMOTFFullname = ""
                                If dr3.Item("FNAME").ToString.Trim = vbNullString Then
                                    VMOTFFullname = Trim(dr3.Item("ORGANIZATION").ToString.Trim)
                                    VMOTFNAME = "YES"
                                Else
                                    VMOTFNAME = "NO"
                                    Originalfullname = ""
                                    If Not dr3.Item("MNAME").ToString.Trim = vbNullString Then
                                        Originalfullname = Mid((dr3.Item("MNAME").ToString.Trim), 1, 1) & "."

                                    End If
                                    VMOTFFullname = dr3.Item("FNAME").ToString.Trim & "|" & Originalfullname & "|" & dr3.Item("LNAME").ToString.Trim

                                End If

                                retvarnum = VMOTFNAME & "|" & LNAME & "|" & FNAME & "|" & MNAME & "|" & ORGANIZATION & "|" & _
                                   PLATE_NO & "|" & MV_FILE_NO & "|" & CHASSIS_NO & "|" & ENGINE_NO & "|" & MVTYPE & "|" & _
                                   MAKE & "|" & FUEL & "|" & COLOR & "|" & Classification & "|" & YearModel & "|" & _
                                   NETC & "|" & FIRSTREGDTE & "|" & CRNO & "|" & ORNO & "|" & BODYTYP & "|" & REBUILID & "|" & _
                                   NETCAP & "|" & GMVW

                                ' This connection is released on both the hit and the miss path
                                ' before the loop moves on.
                                DBdisConnect7(cnCxl)
                                Exit For
                            End If
                            DBdisConnect7(cnCxl)
                        End If
                    ElseIf VRET = 3 Then
                        If Len(numplate) > 8 Then
                            sql4 = "select TOP 1 * from QF where MV_FILE_NO = @numplate ORDER BY AInc"
                        Else
                            sql4 = "select TOP 1 * from QF where PLATE_NO = @numplate ORDER BY AInc"
                        End If

                        Dim cmd3 As New SqlClient.SqlCommand(sql4, cnC)
                        cmd3.Parameters.AddWithValue("@numplate", If(numplate, ""))
                        Dim dr3 As SqlClient.SqlDataReader
                        dr3 = cmd3.ExecuteReader()
                        dr3.Read()
                        If dr3.HasRows Then

                            Dim LNAME As String = ""
                            Dim FNAME As String = ""
                            Dim MNAME As String = ""
                            Dim ORGANIZATION As String = ""
                            Dim PLATE_NO As String = ""
                            Dim MV_FILE_NO As String = ""
                            Dim CHASSIS_NO As String = ""
                            Dim ENGINE_NO As String = ""
                            Dim MVTYPE As String = ""
                            Dim MAKE As String = ""
                            Dim FUEL As String = ""
                            Dim COLOR As String = ""
                            Dim Classification As String = ""
                            Dim YearModel As String = ""
                            Dim NETC As String = ""
                            Dim FIRSTREGDTE As String = ""
                            Dim CRNO As String = ""
                            Dim ORNO As String = ""
                            Dim BODYTYP As String = ""
                            Dim REBUILID As String = ""
                            Dim NETCAP As String = ""
                            Dim GMVW As String = ""
                            Dim VMOTFNAME As String = ""
                            Dim VMOTFFullname As String = ""
                            Dim Originalfullname As String = ""


                            LNAME = IIf(dr3.Item("LNAME").ToString.Trim = vbNullString, "0", dr3.Item("LNAME").ToString.Trim)
                            FNAME = IIf(dr3.Item("FNAME").ToString.Trim = vbNullString, "0", dr3.Item("FNAME").ToString.Trim)
                            MNAME = IIf(dr3.Item("MNAME").ToString.Trim = vbNullString, "0", dr3.Item("MNAME").ToString.Trim)
                            ORGANIZATION = IIf(dr3.Item("ORGANIZATION").ToString.Trim = vbNullString, "0", dr3.Item("ORGANIZATION").ToString.Trim)
                            PLATE_NO = IIf(dr3.Item("PLATE_NO").ToString.Trim = vbNullString, "0", dr3.Item("PLATE_NO").ToString.Trim)
                            MV_FILE_NO = IIf(dr3.Item("MV_FILE_NO").ToString.Trim = vbNullString, "0", dr3.Item("MV_FILE_NO").ToString.Trim)
                            CHASSIS_NO = IIf(dr3.Item("chassis_no").ToString.Trim = vbNullString, "0", dr3.Item("chassis_no").ToString.Trim)
                            ENGINE_NO = IIf(dr3.Item("engine_no").ToString.Trim = vbNullString, "0", dr3.Item("engine_no").ToString.Trim)
                            MVTYPE = IIf(dr3.Item("mv_type").ToString.Trim = vbNullString, "0", dr3.Item("mv_type").ToString.Trim)
                            MAKE = IIf(dr3.Item("make").ToString.Trim = vbNullString, "0", dr3.Item("make").ToString.Trim)
                            FUEL = IIf(dr3.Item("FUEL").ToString.Trim = vbNullString, "0", dr3.Item("fuel").ToString.Trim)

                            ' QF stores fuel as a one-letter code. G becomes Gasoline, D becomes
                            ' Diesel - None Turbo, and any other value, including an empty one,
                            ' becomes 0.
                            If FUEL = "G" Then
                                FUEL = "Gasoline"
                            Else
                                If FUEL = "D" Then
                                    FUEL = "Diesel - None Turbo"
                                Else
                                    FUEL = "0"
                                End If
                            End If


                            COLOR = IIf(dr3.Item("color").ToString.Trim = vbNullString, "0", dr3.Item("color").ToString.Trim)

                            Classification = IIf(dr3.Item("Classification").ToString.Trim = vbNullString, "0", dr3.Item("Classification").ToString.Trim)

                            ' Classification codes G, P and H expand to Government, Private and
                            ' For Hire; anything else becomes 0.
                            If Classification = "G" Then
                                Classification = "Government"
                            Else
                                If Classification = "P" Then
                                    Classification = "Private"
                                Else
                                    If Classification = "H" Then
                                        Classification = "For Hire"
                                    Else
                                        Classification = "0"
                                    End If
                                End If
                            End If
                            YearModel = IIf(dr3.Item("vehicle_model").ToString.Trim = vbNullString, "0", dr3.Item("vehicle_model").ToString.Trim)
                            NETC = IIf(dr3.Item("Vehicle_series").ToString.Trim = vbNullString, "0", dr3.Item("Vehicle_series").ToString.Trim)
                            FIRSTREGDTE = IIf(dr3.Item("DATE_FIRST_REG").ToString.Trim = vbNullString, "0", dr3.Item("DATE_FIRST_REG").ToString.Trim)
                            ' This mapping takes no CR, OR, body type or rebuilt data from QF, so
                            ' those fields are fixed at 0.
                            CRNO = "0"
                            ORNO = "0"
                            BODYTYP = "0"
                            REBUILID = "0"
                            NETCAP = IIf(dr3.Item("net_capacity").ToString.Trim = vbNullString, "0", dr3.Item("net_capacity").ToString.Trim)
                            GMVW = IIf(dr3.Item("GROSS_MV_WEIGHT").ToString.Trim = vbNullString, "0", dr3.Item("GROSS_MV_WEIGHT").ToString.Trim)
                            VMOTFNAME = ""
                            VMOTFFullname = ""
                            If dr3.Item("FNAME").ToString.Trim = vbNullString Then
                                VMOTFFullname = Trim(dr3.Item("ORGANIZATION").ToString.Trim)
                                VMOTFNAME = "YES"
                            Else
                                VMOTFNAME = "NO"
                                Originalfullname = ""
                                If Not dr3.Item("MNAME").ToString.Trim = vbNullString Then
                                    Originalfullname = Mid((dr3.Item("MNAME").ToString.Trim), 1, 1) & "."

                                End If
                                VMOTFFullname = dr3.Item("FNAME").ToString.Trim & "|" & Originalfullname & "|" & dr3.Item("LNAME").ToString.Trim

                            End If
                            retvarnum = VMOTFNAME & "|" & LNAME & "|" & FNAME & "|" & MNAME & "|" & ORGANIZATION & "|" & _
                                   PLATE_NO & "|" & MV_FILE_NO & "|" & CHASSIS_NO & "|" & ENGINE_NO & "|" & MVTYPE & "|" & _
                                   MAKE & "|" & FUEL & "|" & COLOR & "|" & Classification & "|" & YearModel & "|" & _
                                   NETC & "|" & FIRSTREGDTE & "|" & CRNO & "|" & ORNO & "|" & BODYTYP & "|" & REBUILID & "|" & _
                                   NETCAP & "|" & GMVW

                            Exit For
                        Else
                            ' QF is the last source, so a miss here is the overall not-found
                            ' answer.
                            retvarnum = "11"
                            Exit For

                        End If
                    ElseIf VRET = 4 Then

                    End If
                Next
            Else
                ' A DBConnect3 failure returns "20" without trying the ALLDATA or QF sources. The
                ' lto lookups above have already been tried by this point.
                retvarnum = 20
            End If
            DBdisConnect3(cnC)
        Catch ex As Exception

        End Try
        Return retvarnum

    End Function

    ''' <summary>
    ''' Maps an activated PC id, as found by isPCActivated, to its station number. Both the service
    ''' access gate and the application version check must pass. It returns the etcno on success; -1
    ''' for a closed service, a missing or disabled PC, or any exception; and 0 when the version is
    ''' not enabled or the connection fails.
    ''' </summary>
    <WebMethod()> _
   Public Function PCETCNO(ByVal pcid As Integer, ByVal appkey As String, ByVal appver As String) As Integer
        Dim etcno As Integer = 0
        Dim verenabled As Integer

        Try


            If IsAccessAllowed() = True Then
                verenabled = isAppVerEnabled(appkey, appver)

                If verenabled > 0 Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        ' disabled=0 leaves out PCs that have been switched off, so they answer -1
                        ' like an unknown id.
                        Dim s As String = "SELECT etcno FROM petcpc WHERE pcid=@pcid AND disabled=0;;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            etcno = dr.Item("etcno")
                        Else
                            etcno = -1
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                Else

                End If
            Else
                etcno = -1
            End If

            Return etcno
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the station number linked to a username through petcusers and etcinfo, taken from
    ''' the first row read. It gives -1 when the user has no station or on an exception, and 0 when
    ''' the connection fails.
    ''' </summary>
    <WebMethod()> _
    Public Function UserETCNO(ByVal username As String, ByVal appkey As String, ByVal appver As String) As Integer
        Try
            Dim etcno As Integer = 0
            Dim cn As New SqlConnection

            If DBConnect1(cn) Then
                Dim s As String = "SELECT etcinfo.etcno,etcname FROM etcinfo INNER JOIN petcusers ON petcusers.etcno=etcinfo.etcno WHERE petcusers.username=@username;"
                Dim c As New SqlCommand(s, cn)
                Dim dr As SqlDataReader
                c.Parameters.AddWithValue("@username", username.Trim)
                dr = c.ExecuteReader()
                dr.Read()
                If dr.HasRows Then
                    etcno = dr.Item("etcno")
                Else
                    etcno = -1
                End If
                dr.Close()
                c.Dispose()
                DBdisConnect1(cn)
            End If
            Return etcno
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Not marked as a WebMethod, so it can be called only from server code. It returns the
    ''' userrole from petcusers: -1 when the user is unknown or an exception occurs, and 0 when the
    ''' connection fails.
    ''' </summary>
    Function GetUserRole(ByVal username As String) As Integer
        Try
            Dim userrole As Integer = 0
            Dim cn As New SqlConnection

            If DBConnect1(cn) Then
                Dim s As String = "SELECT userrole FROM petcusers WHERE username=@username;"
                Dim c As New SqlCommand(s, cn)
                Dim dr As SqlDataReader
                c.Parameters.AddWithValue("@username", username.Trim)
                dr = c.ExecuteReader()
                dr.Read()
                If dr.HasRows Then
                    userrole = dr.Item("userrole")
                Else
                    userrole = -1
                End If
                dr.Close()
                c.Dispose()
                DBdisConnect1(cn)
            End If
            Return userrole
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the active rows of tblconnection in TMPDS and reports 1 when they were read, -4 when
    ''' the connection failed, and -1 on an exception, following the code list below. The result
    ''' says nothing about how many rows were found, so 1 can come with an empty table.
    ''' </summary>
    <WebMethod()> _
   Public Function ChangeConnection(ByVal ETCNO As String, ByRef TMPDS As DataSet) As Integer

        'Return 1 means successful method execution...
        'Similarly: Negative integer means failure, 0 means no result 
        'There are reserved negative values for common errors:
        ' -1 is no permission or access
        ' -2 is wrong inputs
        ' -3 is no login session / server encountered no user login info
        ' -4 is server or service cannot connect to database and resources / no connection to database
        Dim RUN As Integer = 0
        Dim sessionres As Integer = 0

        Try

            TMPDS = New DataSet

            Dim CN1 As New SqlConnection

            If DBConnect1(CN1) Then
                Dim SQL3 As String = "SELECT * FROM  tblconnection  where isactive = 1"
                Dim DP As New SqlDataAdapter(SQL3, CN1)
                DP.Fill(TMPDS, "TMPDS")
                DP.Dispose()
                DBdisConnect1(CN1)
                sessionres = 1
            Else
                sessionres = -4

            End If

            RUN = sessionres

            Return RUN
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Changes a session user's password in petcusers only when the old password matches. The
    ''' session is checked with CheckLoginSession, and the username comes from sess, not from the
    ''' caller. The result is the affected-row count: 1 on success, and 0 when the old password is
    ''' wrong or the session or connection check fails. -1 means the service is closed or an
    ''' exception occurred.
    ''' </summary>
    <WebMethod()> _
    Function ChangePassword(ByVal usersession As String, ByVal password1 As String, ByVal password2 As String) As Integer
        Try

            Dim res As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "UPDATE petcusers SET pw=@pw2 WHERE username=@username AND pw=@pw1;"
                        Dim c As New SqlCommand(s, cn)

                        c.Parameters.AddWithValue("@username", sess.username)
                        ' Both passwords are trimmed, so surrounding spaces are neither needed to
                        ' match nor stored.
                        c.Parameters.AddWithValue("@pw1", password1.Trim)
                        c.Parameters.AddWithValue("@pw2", password2.Trim)
                        res = c.ExecuteNonQuery()

                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                res = -1

            End If

            Return res
        Catch ex As Exception

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' A server-side helper, not exposed as a WebMethod, that stores a camera id in petcpc.camid
    ''' for the session's PC. It returns the affected-row count: 1 on success, and 0 when the
    ''' session or connection check fails or no PC row matches. It returns -1 when access is closed
    ''' or on an exception.
    ''' </summary>
    Function SetPCCam(ByVal usersession As String, ByVal cam As Integer) As Integer
        Try

            Dim ret As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "UPDATE petcpc SET camid=@camid WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        c.Parameters.AddWithValue("@camid", cam)
                        ret = c.ExecuteNonQuery()

                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads back the camid stored by SetPCCam for the session's PC. Unlike the setter, it starts
    ''' at -1, so -1 covers an invalid session, a failed connection, a missing PC row, a closed
    ''' service and any exception. That includes a DBNull camid, which cannot convert to Integer.
    ''' </summary>
    Function GetPCCam(ByVal usersession As String) As Integer
        Try

            Dim ret As Integer = -1

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "SELECT camid FROM petcpc WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            ret = dr.Item("camid")
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the eesetting text of the session's PC. It gives an empty string when access is
    ''' closed, the session is invalid, the connection fails, no row exists, or an exception occurs.
    ''' </summary>
    Function GetEE(ByVal usersession As String) As String
        Try

            Dim ret As String = ""

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "SELECT eesetting FROM petcpc WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            ret = dr.Item("eesetting")
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = ""

            End If

            Return ret
        Catch ex As Exception

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Lists the enabled operators of the session's station as "lname, fname mname" in a table
    ''' named PETCOP. It selects rows whose tesdaexpiry is not later than the server's current time.
    ''' A refusal or failure gives a DataSet without that table, so callers must check for the table
    ''' before reading it.
    ''' </summary>
    <WebMethod()> _
    Function GetPETCOP(ByVal usersession As String) As DataSet
        Try

            Dim ds As New DataSet

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        ' CONCAT treats NULL parts as empty text, so an operator with no middle
                        ' name comes out with a trailing space.
                        Dim s As String = "SELECT CONCAT(lname,', ',fname,' ', mname) AS fullname FROM petcop WHERE tesdaexpiry <= GETDATE() AND disabled=0 AND etcno=@etcno;"
                        Dim c As New SqlDataAdapter(s, cn)

                        c.SelectCommand.Parameters.AddWithValue("@etcno", sess.etcno)
                        c.Fill(ds, "PETCOP")

                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            End If

            Return ds
        Catch ex As Exception

            Return New DataSet
        End Try
    End Function

    ''' <summary>
    ''' Stores a path for the session's PC in one of two petcpc columns chosen by fuel type: 1
    ''' writes tester1, and any other value, such as 2 or 0, writes tester2. It returns the
    ''' affected-row count, 0 when the session or connection check fails, and -1 when access is
    ''' closed or on an exception.
    ''' </summary>
    Function SetPCMIP(ByVal usersession As String, ByVal MIFuelType As Integer, ByVal MIPath As String) As Integer
        Try

            Dim ret As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String

                        If MIFuelType = 1 Then
                            s = "UPDATE petcpc SET tester1=@MIPath WHERE pcid=@pcid;"
                        Else
                            s = "UPDATE petcpc SET tester2=@MIPath WHERE pcid=@pcid;"
                        End If

                        Dim c As New SqlCommand(s, cn)

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        c.Parameters.AddWithValue("@MIPath", MIPath)
                        ret = c.ExecuteNonQuery()

                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Reads the path stored by SetPCMIP using the same choice: 1 for tester1, any other value for
    ''' tester2. A null column becomes an empty string, and every refusal or failure also gives an
    ''' empty string.
    ''' </summary>
    Function GetPCMIP(ByVal usersession As String, ByVal MIFuelType As Integer) As String
        Try

            Dim ret As String = ""

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "SELECT tester1, tester2 FROM petcpc WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            If MIFuelType = 1 Then
                                ret = If(IsDBNull(dr.Item("tester1")) = True, "", dr.Item("tester1"))
                            Else
                                ret = If(IsDBNull(dr.Item("tester2")) = True, "", dr.Item("tester2"))
                            End If
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = ""

            End If

            Return ret
        Catch ex As Exception

            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Stores the mitape value for the session's PC and returns the affected-row count. 0 and -1
    ''' mean the same as in SetPCMIP.
    ''' </summary>
    Function SetPCMIT(ByVal usersession As String, ByVal MITape As Integer) As Integer
        Try

            Dim ret As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String
                        s = "UPDATE petcpc SET mitape=@MITape WHERE pcid=@pcid;"

                        Dim c As New SqlCommand(s, cn)

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        c.Parameters.AddWithValue("@MITape", MITape)
                        ret = c.ExecuteNonQuery()

                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the mitape value stored by SetPCMIT. It gives 0 when the session or connection check
    ''' fails or no row exists. It gives -1 when access is closed or an exception occurs, including
    ''' a null mitape, which cannot convert to Integer.
    ''' </summary>
    Function GetPCMIT(ByVal usersession As String) As Integer
        Try

            Dim ret As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "SELECT mitape FROM petcpc WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            ret = dr.Item("mitape")
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns the session PC's maxtransactionsperday, reading a null column as 0. An exception
    ''' also gives 0, not -1 as in the neighbouring getters, so callers cannot tell a failure from a
    ''' zero limit. Only a closed service returns -1.
    ''' </summary>
    Function GetPCMaxTrans(ByVal usersession As String) As Integer
        Try

            Dim ret As Integer = 0

            If IsAccessAllowed() = True Then
                Dim sess As sessionstruct = sessionstructinit()

                If CheckLoginSession(usersession, sess) = True Then
                    Dim cn As New SqlConnection

                    If DBConnect1(cn) Then
                        Dim s As String = "SELECT maxtransactionsperday FROM petcpc WHERE pcid=@pcid;"
                        Dim c As New SqlCommand(s, cn)
                        Dim dr As SqlDataReader

                        c.Parameters.AddWithValue("@pcid", sess.pcid)
                        dr = c.ExecuteReader()
                        dr.Read()

                        If dr.HasRows Then
                            ret = If(IsDBNull(dr.Item("maxtransactionsperday")) = True, 0, dr.Item("maxtransactionsperday"))
                        End If

                        dr.Close()
                        c.Dispose()
                        DBdisConnect1(cn)
                    End If
                End If
            Else
                ret = -1

            End If

            Return ret
        Catch ex As Exception

            Return 0
        End Try
    End Function

#End Region



End Class
