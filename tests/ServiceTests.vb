Imports System.Configuration
Imports System.Data.SqlClient

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test calls Service1 as the host does, on rows that it puts into the database through the stand-in.
Public Class ServiceTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own Service1. State
    ''' the service keeps for the whole process, such as the expiry switch set by DONE, still
    ''' carries from test to test, and with parallel runs turned off the tests take turns on that
    ''' state and on the one database.
    ''' </summary>
    Private ReadOnly service As New NewWebService.Service1

    ' Runs sql on the service's database, with @p0, @p1, ... taken from args; answers the first value.
    Private Shared Function Exec(sql As String, ParamArray args() As Object) As Object
        ' Each call opens its own connection on the DBConnect1 connection string from the config
        ' file, and the Using block closes it once the scalar has been read.
        Using cn As New SqlConnection(ConfigurationManager.ConnectionStrings("DBConnect1").ConnectionString)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To args.Length - 1
                ' The names are "@p" & i, so args(0) binds @p0 and args(1) binds @p1. AddWithValue
                ' takes the SQL type from the .NET value, so an Integer goes as int and a Date as
                ' datetime. An @p name in the text that has no argument stays unbound and the
                ' command fails.
                cmd.Parameters.AddWithValue("@p" & i, args(i))
            Next
            ' ExecuteScalar answers the first column of the first row and Nothing when no row
            ' comes back, as for INSERT, UPDATE and DELETE. The callers ignore the answer for
            ' those statements.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Opens the service all day, every day (petcschedule).
    Private Shared Sub OpenSchedule()
        ' Clearing first means the schedule holds exactly these seven rows, whatever earlier tests
        ' left in the table.
        Exec("DELETE FROM petcschedule")
        For day As Integer = 1 To 7
            ' Days 1 to 7 each run from 00:00:00 to 23:59:59, so a test run at any normal time of
            ' day falls inside the schedule.
            Exec("INSERT INTO petcschedule (dayoftheweek, timefrom, timeto) VALUES (@p0, '00:00:00', '23:59:59')", day)
        Next
    End Sub

    ' A data set holding one row of table, from name/value pairs.
    Private Shared Function OneRow(table As String, ParamArray pairs() As Object) As DataSet
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add(table)
        Dim row As DataRow = t.NewRow
        ' The pairs alternate name and value. An odd count makes pairs(i + 1) run past the end,
        ' and a Nothing value fails on GetType.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ' Each column takes the runtime type of its value, so "0" makes a String column and
            ' Now makes a DateTime column. A name given twice makes Columns.Add throw.
            t.Columns.Add(CStr(pairs(i)), pairs(i + 1).GetType)
            row(CStr(pairs(i))) = pairs(i + 1)
        Next
        ' The row is added only after every column exists, so it carries all the pairs.
        t.Rows.Add(row)
        Return ds
    End Function

    ' A test transaction as the desktop client uploads it: every field "0" but those given.
    Private Shared Function Transaction(etcno As Integer, plate As String) As DataSet
        ' Every line but the last ends in one space, so the split on single spaces gives no empty
        ' names.
        Dim names() As String = ("xsOth_province xsTESDA xsTEST_O2 xsbarangay_code xschassis_no xsclassification xscolor xscr_no " &
            "xsdate_first_reg xsdiesel_type xsdteapply xsengine_no xsengineno xsfld1 xsfld10 xsfld13 xsfld2 xsfld3 xsfld5 xsfld6 xsfld7 " &
            "xsfld8 xsfld9 xsfname xsfuel_type xsg1 xsg10 xsg2 xsg3 xsg9 xsgross_mv_weight xsimage xslname xsmacaddress xsmake xsmname " &
            "xsmunicipal_code xsmv_file_no xsmv_type xsnoconduct xsnotest xsnotype xsoperator xsor_no xsorganization xsoth_barangay " &
            "xsoth_municipal xsowner_address xspetc_accr_no xspetc_result xsprovince_code xsrecstatus xsregion_code xsreprint xsretest " &
            "xsrpm xsswicompany xsswimotor xstempno xstesda xstest_ave_d xstest_co xstest_co2 xstest_hc xstest_n xstest_purpose " &
            "xstest_temp xstrpic xstyptrans xstypdevice xsvehicle_model xsvehicle_series xComputername").Split(" "c)
        ' These five fields are the ones the upload tests check afterwards. The idtrans "77" is
        ' looked up later as idtrans = 77 and tran_id = 77, and the CEC value for plate PLT10
        ' becomes CECPLT10. No name here also appears in the list above, since OneRow would throw
        ' on a repeated column.
        Dim pairs As New List(Of Object) From {"xsgdclinic", CStr(etcno), "xsidtrans", "77", "xsplate_no", plate,
                                               "xscec_number", "CEC" & plate, "xsdatetime_tested", Now}
        For Each name As String In names
            pairs.Add(name)
            pairs.Add("0")
        Next
        Return OneRow("mvtdata", pairs.ToArray)
    End Function

    <Fact>
    Public Sub GetWSVersionAnswersTheAssemblyVersion()
        ' The expected answer is the four-part version string 1.0.0.0.
        Assert.Equal("1.0.0.0", service.GetWSVersion())
    End Sub

    <Fact>
    Public Sub ActivatePCActivatesOnceWithAnIssuedCode()
        ' The schedule must be open first. With an empty schedule, ActivatePC answers "Server is
        ' Closed for any Transaction." before it looks at the code, as the next test shows.
        OpenSchedule()
        ' The code is unused (0), issued (1) and issued to ETC 2, which is the first argument
        ' passed below.
        Exec("INSERT INTO petcactivationcodes (activationcode, used, issued, issuedto) VALUES ('ACT-2', 0, 1, 2)")

        ' The order matters here. The first call activates the PC, the same hardware then gets
        ' "already Activated", and new hardware with the same code is refused as used.
        Assert.Equal("Activation Successful.", service.ActivatePC(2, "HDD-2", "NIC-2", "ACT-2", "", ""))
        Assert.True(service.isPCActivated(2, "HDD-2", "NIC-2") > 0)
        Assert.Equal("PC is already Activated", service.ActivatePC(2, "HDD-2", "NIC-2", "ACT-2", "", ""))
        Assert.Equal("Activation Code Already Used.", service.ActivatePC(2, "HDD-2B", "NIC-2B", "ACT-2", "", ""))
    End Sub

    <Fact>
    Public Sub ActivatePCRefusesOutsideTheScheduleAndBadCodes()
        ' issued = 0 is what later brings the "not yet Issued" answer.
        Exec("INSERT INTO petcactivationcodes (activationcode, used, issued, issuedto) VALUES ('ACT-2C', 0, 0, 2)")
        Exec("DELETE FROM petcschedule")
        ' The schedule is empty at this point, so even a valid code is refused with the closed
        ' message.
        Assert.Equal("Server is Closed for any Transaction.", service.ActivatePC(2, "HDD-2C", "NIC-2C", "ACT-2C", "", ""))

        OpenSchedule()
        ' The existence of the code is reported before its issued flag. A missing code never
        ' reaches the issued check.
        Assert.Equal("Activation Code does not exist.", service.ActivatePC(2, "HDD-2C", "NIC-2C", "NO-SUCH-CODE", "", ""))
        Assert.Equal("Activation Code is not yet Issued by TechSupport.", service.ActivatePC(2, "HDD-2C", "NIC-2C", "ACT-2C", "", ""))
        ' None of the refused calls leaves an activation behind for this hardware.
        Assert.Equal(0, service.isPCActivated(2, "HDD-2C", "NIC-2C"))
    End Sub

    ' An ETC with its user, config, region and machine rows, as WebLogin reads them.
    Private Shared Sub AddEtc(etcno As Integer, expired As Date, dtiExpired As Date)
        ' @p0 is the etcno and @p1 the user name, for example user3 for ETC 3. The password is
        ' always pw.
        Exec("INSERT INTO users (fullname, username, password, etcno) VALUES ('Juan Cruz', @p1, 'pw', @p0)", etcno, "user" & etcno)
        Exec("INSERT INTO tblconfig (etcno, isdisabled, iswindowsdisabled) VALUES (@p0, 0, 0)", etcno)
        ' reg_num "R" & etcno is the key that etcinfo.region points to below, and it ties the ETC
        ' to region code NCR.
        Exec("INSERT INTO tblregion (reg_num, reg_code) VALUES (@p0, 'NCR')", "R" & etcno)
        ' The expired and dtiExpired arguments decide which refusal WebLogin gives. The auth_date
        ' is set one year back.
        Exec("INSERT INTO etcinfo (etcno, etcname, etcadd, authnumber, auth_date, expired_date, dti_expired, etcint, region) " &
             "VALUES (@p0, @p1, 'Main St', 'AUTH', @p2, @p3, @p4, 'E1', @p5)", etcno, "ETC " & etcno, Today.AddYears(-1), expired, dtiExpired, "R" & etcno)
        ' Board HDD with machine PC1 is the pair that WebLogin accepts. Any other pair is answered
        ' with "3~board~machine", as the next test shows.
        Exec("INSERT INTO etcinfo_dtl (etcno, board, machine, fuel_type) VALUES (@p0, 'HDD', 'PC1', 'GAS')", etcno)
    End Sub

    <Fact>
    Public Sub WebLoginLogsInAndWebLogoutClosesTheLog()
        AddEtc(3, Today.AddYears(1), Today.AddYears(1))

        Dim answer As String = service.WebLogin("user3", "pw", "HDD", "PC1", "3")
        ' A successful login answers "0" followed by pipe-separated fields: the full name, the ETC
        ' name, address and auth number, and at the end the fuel type GAS, region code NCR and -2.
        Assert.StartsWith("0", answer)
        Assert.Contains("|Juan Cruz||ETC 3|Main St|AUTH|", answer)
        Assert.EndsWith("||GAS|NCR|-2", answer)
        ' The login leaves one open ONLINE row in tblpetc_log. COUNT(*) comes back as a Long here,
        ' hence 1L.
        Assert.Equal(1L, Exec("SELECT COUNT(*) FROM tblpetc_log WHERE petc_etcno = 3 AND dtelogout IS NULL AND status = 'ONLINE'"))

        Assert.Equal("True", service.WebLogout("3", "ETC 3", "HDD", "PC1"))
        ' Logout closes that same row rather than adding one: there is still exactly one row, now
        ' with dtelogout set and status OFFLINE.
        Assert.Equal(1L, Exec("SELECT COUNT(*) FROM tblpetc_log WHERE petc_etcno = 3 AND dtelogout IS NOT NULL AND status = 'OFFLINE'"))
    End Sub

    <Fact>
    Public Sub WebLoginRefusesBadUsersEtcsAndMachines()
        ' ETC 31 has valid dates but is disabled below. ETC 32 has an expired_date of yesterday,
        ' and ETC 33 has a dti_expired of yesterday.
        AddEtc(31, Today.AddYears(1), Today.AddYears(1))
        AddEtc(32, Today.AddDays(-1), Today.AddYears(1))
        AddEtc(33, Today.AddYears(1), Today.AddDays(-1))
        Exec("UPDATE tblconfig SET isdisabled = -1 WHERE etcno = 31")

        ' A wrong password gives "1..." even for the disabled ETC 31, so the credential check
        ' comes before the disabled flag.
        Assert.Equal("1Access Denied... Invalid Users!!!", service.WebLogin("user31", "wrong", "HDD", "PC1", "31"))
        Assert.Equal("6|Access Denied..!!!", service.WebLogin("user31", "pw", "HDD", "PC1", "31"))
        Assert.Equal("4", service.WebLogin("user32", "pw", "HDD", "PC1", "32"))
        Assert.Equal("5", service.WebLogin("user33", "pw", "HDD", "PC1", "33"))
        ' Once ETC 31 is enabled again, an unknown board and machine pair is answered as
        ' "3~OTHER~PC9".
        Exec("UPDATE tblconfig SET isdisabled = 0 WHERE etcno = 31")
        Assert.Equal("3~OTHER~PC9", service.WebLogin("user31", "pw", "OTHER", "PC9", "31"))
    End Sub

    ' The expiry switch holds for the rest of the process, so a date far ahead lifts it again.
    <Fact>
    Public Sub DoneWithAPastDateStopsWebLogin()
        AddEtc(4, Today.AddYears(1), Today.AddYears(1))
        Try
            ' DONE with yesterday's date answers "True", and after that WebLogin answers "False"
            ' even for a valid user and machine.
            Assert.Equal("True", service.DONE(True, Today.AddDays(-1)))
            Assert.Equal("False", service.WebLogin("user4", "pw", "HDD", "PC1", "4"))
        Finally
            ' The Finally block restores the switch even when an assertion fails. Because the
            ' switch lasts for the whole process, leaving it on would block the logins of every
            ' later test.
            service.DONE(True, #12/31/9998#)
        End Try
        Assert.StartsWith("0", service.WebLogin("user4", "pw", "HDD", "PC1", "4"))
    End Sub

    <Fact>
    Public Sub AccessLevelFollowsTheConfigRows()
        Exec("INSERT INTO tblconfig (etcno, isdisabled, iswindowsdisabled) VALUES (5, 0, 0)")
        Exec("INSERT INTO tblconfig_dtl (etcno, computername, disabled) VALUES (5, 'PC5', 0)")
        Exec("INSERT INTO users (fullname, username, password, etcno) VALUES ('Ana', 'user5', 'pw5', 5)")

        Assert.Equal("0|0|-2", service.ACCESS_LEVEL("PC5", "5"))
        Assert.Equal("0|3|-2", service.ACCESS_LEVEL("NO-ROW", "5"))
        ' DISABLEDENABLED answers "10" and writes -1 into tblconfig.isdisabled, which the next
        ' line reads back as an Integer.
        Assert.Equal("10", service.DISABLEDENABLED("5", True))
        Assert.Equal(-1, Exec("SELECT isdisabled FROM tblconfig WHERE etcno = 5"))
        ' Once the ETC is disabled, the answer for PC5 puts "6|Access Denied..Pls. Contact
        ' CCare!!!|" in front of the earlier "0|-2".
        Assert.Equal("6|Access Denied..Pls. Contact CCare!!!|0|-2", service.ACCESS_LEVEL("PC5", "5"))
        ' A matching user name and password gives back the user name, and a wrong password gives
        ' an empty string.
        Assert.Equal("user5", service.GetAccess("user5", "pw5"))
        Assert.Equal("", service.GetAccess("user5", "wrong"))
    End Sub

    <Fact>
    Public Sub MachineInfoChangesWhatMachineInterfaceReturns()
        Exec("INSERT INTO tblmachine2 (etcno, computername, origfilename, productname, productversion, filepath, active) VALUES (6, 'PC6', 'app.exe', 'App', '1.0', 'C:\app', 1)")
        Exec("INSERT INTO etcinfo_dtl (etcno, board, machine, fuel_type) VALUES (6, 'HDD6', 'PC6', 'GAS')")

        ' The answer joins etcno, computername, origfilename, productname, productversion,
        ' filepath and active with "~", in that order.
        Assert.Equal("6~PC6~app.exe~App~1.0~C:\app~1", service.MachineInterface("6", "PC6"))
        Assert.Equal("1", service.MachineInfo("6", "app.exe", "App", "2.5"))
        Assert.Equal("6~PC6~app.exe~App~2.5~C:\app~1", service.MachineInterface("6", "PC6"))
        ' An unknown computername gives "False", while a non-numeric etcno such as "six" gives
        ' "1".
        Assert.Equal("False", service.MachineInterface("6", "NO-PC"))
        Assert.Equal("1", service.MachineInterface("six", "PC6"))
        ' GetMachineName is handed Nothing for its data set, and it reads the same row with the
        ' updated version.
        Dim machine As DataTable = service.GetMachineName("6", "PC6", "HDD6", Nothing).Tables(0)
        Assert.Equal("2.5", machine.Rows(0)("productversion"))
    End Sub

    <Fact>
    Public Sub LookupTablesAreServedAndUpdateFlagsReset()
        Exec("INSERT INTO tblmodel (dscmodel) VALUES ('2020')")
        Exec("INSERT INTO tblmodel2 (petcno, dscmodel, swiupdated) VALUES (7, '2020', 1)")
        Exec("INSERT INTO tblseries (dscseries) VALUES ('Vios')")
        Exec("INSERT INTO tblcolor (dsccolor) VALUES ('Red')")
        Exec("INSERT INTO tblmake (nomake, dscmake) VALUES ('T1', 'Toyota')")
        Exec("INSERT INTO tblmvtype2 (petcno, dscmvtype, swiupdated) VALUES (7, 'Car', 1)")
        Exec("INSERT INTO tblconnection (connectionname, isactive) VALUES ('main', 1)")
        Exec("INSERT INTO tblitname (etcno, name) VALUES (7, 'IT Seven')")
        Dim ds As DataSet = Nothing

        Assert.NotEmpty(service.GetYrModelList("").Tables("YrModelList").Select("dscmodel = '2020'"))
        Assert.NotEmpty(service.GetTblSERIES("7", ds).Tables(0).Select("dscseries = 'Vios'"))
        Assert.NotEmpty(service.GetTblCOLOR("7", ds).Tables(0).Select("dsccolor = 'Red'"))
        ' The served table has the columns makeno and makename, which hold the nomake and dscmake
        ' values seeded above.
        Assert.NotEmpty(service.GetTblMAKE("7", ds).Tables(0).Select("makename = 'Toyota' AND makeno = 'T1'"))
        Assert.NotEmpty(service.GetTblModel("7", ds).Tables(0).Select("dscmodel = '2020'"))
        ' Serving the models resets swiupdated for petcno 7 from 1 to 0.
        Assert.Equal(0, Exec("SELECT swiupdated FROM tblmodel2 WHERE petcno = 7"))
        ' The call order matters. The MVTYPE row flagged swiupdated = 1 is served once, and the
        ' second call finds none left.
        Assert.Equal(1, service.GetTblMVTYPE("7", ds).Tables(0).Rows.Count)
        Assert.Equal(0, service.GetTblMVTYPE("7", ds).Tables(0).Rows.Count)
        Assert.Equal(1, service.ChangeConnection("7", ds))
        Assert.NotEmpty(ds.Tables(0).Select("connectionname = 'main'"))
        Assert.Equal("IT Seven", service.ITNAME("7"))
        ' An etcno with no tblitname row gives " No title", with a leading space.
        Assert.Equal(" No title", service.ITNAME("70"))
    End Sub

    <Fact>
    Public Sub ConductorsOfAnEtcAreServed()
        ' T-81 has a TESDA expiration of yesterday and an lto_expired one year ahead. T-82 uses
        ' @p0 for both dates, so both are one year ahead.
        Exec("INSERT INTO tblconduct (etcno, tesdanum, firstconduct, lastconduct, expiration_date, lto_expired, swidisable) VALUES (8, 'T-81', 'Juan', 'Cruz', @p0, @p1, 0)", Today.AddDays(-1), Today.AddYears(1))
        Exec("INSERT INTO tblconduct (etcno, tesdanum, firstconduct, lastconduct, expiration_date, lto_expired, swidisable) VALUES (8, 'T-82', 'Ana', 'Reyes', @p0, @p0, 0)", Today.AddYears(1))
        Dim ds As DataSet = Nothing

        ' Both conductors are served, whatever their expiry dates.
        Assert.Equal(2, service.GetTblCONDUCT("8", ds).Tables(0).Rows.Count)
        Assert.Equal(2, service.GetMVECT("8", ds).Tables(0).Rows.Count)
        ' The name is matched as first name, a space, then last name.
        Dim named As DataTable = service.GetTblCONDUCTNAME("8", "Ana Reyes", ds).Tables(0)
        Assert.Equal(1, named.Rows.Count)
        Assert.Equal("T-82", named.Rows(0)("tesdanum"))
        ' An expired TESDA number gives "first last-" followed by the expiry date. CStr of a date
        ' at midnight shows only the date part, in the current culture. A valid number gives "0"
        ' and an unknown one gives "11".
        Assert.Equal("Juan Cruz-" & CStr(Today.AddDays(-1)), service.Get_TESDA_VAL("8", "T-81"))
        Assert.Equal("0", service.Get_TESDA_VAL("8", "T-82"))
        Assert.Equal("11", service.Get_TESDA_VAL("8", "T-89"))
    End Sub

    <Fact>
    Public Sub LibraryUpdatesAreServedUntilMarked()
        Exec("INSERT INTO tbl_lib_updates (petc_no, lib_number, lib_desc, swi_updated) VALUES (9, 'L1', 'First', 0)")
        Exec("INSERT INTO tbl_lib_updates (petc_no, lib_number, lib_desc, swi_updated) VALUES (9, 'L2', 'Second', 0)")
        Dim ds As DataSet = Nothing

        Assert.Equal(2, service.GetTbLibrary("9", ds).Tables(0).Rows.Count)
        ' L1 is marked through its petc number, lib number and description. L2 is marked through
        ' the recid read back from the table. Each call answers 1.
        Assert.Equal(1, service.UpdateTbLibrary(9, "L1", "First"))
        Assert.Equal(1, service.UpdateLibraryTbl(CInt(Exec("SELECT recid FROM tbl_lib_updates WHERE lib_number = 'L2'"))))
        ' With both updates marked, none are served any longer.
        Assert.Equal(0, service.GetTbLibrary("9", ds).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub UploadedTransactionsAreStored()
        Exec("INSERT INTO etcinfo (etcno, etcname, etcint) VALUES (10, 'ETC 10', 'E10')")

        Assert.Equal("44", service.UPLOADTRANS(Transaction(10, "PLT10")))
        Assert.Equal(1L, Exec("SELECT COUNT(*) FROM newcarinfo WHERE etcno = 10 AND plate_no = 'PLT10' AND idtrans = 77"))
        Assert.Equal("44", service.UPLOADTRANS2(Transaction(10, "PLT10")))
        Assert.Equal("E10", Exec("SELECT petc_code FROM petcdb WHERE plate_no = 'PLT10' AND cec_number = 'CECPLT10' AND tran_id = 77"))
        Assert.Equal("44", service.UPLOADTRANS2(Transaction(10, "PLT10")))
        Assert.Equal(1L, Exec("SELECT COUNT(*) FROM petcdb WHERE plate_no = 'PLT10'"))
        ' The same data sent through UploadTransaction gives the integer 23 rather than a string
        ' code.
        Assert.Equal(23, service.UploadTransaction(Transaction(10, "PLT10")))
    End Sub

    <Fact>
    Public Sub UploadedPicturesAreServedBack()
        Dim picture As String = New String("A"c, 6000)
        ' The key X1idtrans keeps its mixed case as given, and xdtecreated goes in as a string
        ' rather than a date.
        Dim ds As DataSet = OneRow("mvtdata2", "x1numplate", "PLT11", "x1etcno", "11", "X1idtrans", "111", "xstrpic", picture,
                                   "xdtecreated", "12/15/2026", "xpicpath", "C:\pic", "xa1", "a", "xa2", "b", "xcecno", "CEC11")

        Assert.Equal("43", service.UPLOADPICTURES(ds))
        Dim image As DataTable = service.GetIMAGE("11", 111, "PLT11", Nothing).Tables(0)
        Assert.Equal(picture, image.Rows(0)("strpic"))
        Assert.Equal("CEC11", image.Rows(0)("cec"))
    End Sub

    <Fact>
    Public Sub ConfirmationCodesAreCopiedToTheTransaction()
        ' Two unconfirmed middle rows (swi_etc 0), each with a matching newcarinfo row. Idtrans
        ' 121 has status 1, Passed, and idtrans 122 has status 3, Failed.
        Exec("INSERT INTO tblmiddle (etcno, idtrans, numplate, cec_no, statuscode, statusdesc, cdeconfirm, swi_etc) VALUES (12, 121, 'PLT12', 'CEC12', 1, 'Passed', 'CONF12', 0)")
        Exec("INSERT INTO newcarinfo (etcno, idtrans, plate_no, cec_number) VALUES (12, 121, 'PLT12', 'CEC12')")
        Exec("INSERT INTO tblmiddle (etcno, idtrans, numplate, cec_no, statuscode, statusdesc, cdeconfirm, swi_etc) VALUES (12, 122, 'PLT12B', 'CEC12B', 3, 'Failed', 'CONF12B', 0)")
        Exec("INSERT INTO newcarinfo (etcno, idtrans, plate_no, cec_number) VALUES (12, 122, 'PLT12B', 'CEC12B')")

        ' For 121 the answer carries CONF12 and status 1 with Passed. The confirmation code is
        ' copied into newcarinfo.authentication_no, and the middle row's swi_etc becomes -1.
        Assert.Equal("1|CONF12|1|Passed", service.Get_C_CODE("12", "121", "PLT12", "CEC12"))
        Assert.Equal("CONF12", Exec("SELECT authentication_no FROM newcarinfo WHERE idtrans = 121"))
        Assert.Equal(-1, Exec("SELECT swi_etc FROM tblmiddle WHERE idtrans = 121"))
        ' An idtrans with no middle row gives "-1".
        Assert.Equal("-1", service.Get_C_CODE("12", "129", "PLT12", "CEC12"))

        Dim ds As DataSet = Nothing
        ' GetConfirmCode answers 1 and copies both the confirmation code and status code 3 into
        ' newcarinfo.
        Assert.Equal(1, service.GetConfirmCode("12", "PLT12B", "CEC12B", "122", "", ds))
        Assert.Equal("CONF12B", Exec("SELECT authentication_no FROM newcarinfo WHERE idtrans = 122"))
        Assert.Equal(3, Exec("SELECT statuscode FROM newcarinfo WHERE idtrans = 122"))
    End Sub

    <Fact>
    Public Sub ReportsCountTheEtcsTransactions()
        Exec("INSERT INTO tblmiddle (etcno, idtrans, numplate, cec_no, statuscode, datetime_inserted) VALUES (13, 131, 'PLT13', 'CEC13', 1, @p0)", #12/10/2026 10:00:00 AM#)
        Exec("INSERT INTO tblmiddle (etcno, idtrans, numplate, cec_no, statuscode, datetime_inserted) VALUES (13, 132, 'PLT13B', 'CEC13B', 1, @p0)", #11/10/2026 10:00:00 AM#)
        Exec("INSERT INTO etcinfo_dtl (etcno, board, machine, fuel_type) VALUES (13, 'HDD13', 'PC13', 'GAS')")
        ' oth_province PC13 and fld2 HDD13 match the machine and board in etcinfo_dtl, and the
        ' test is dated in December.
        Exec("INSERT INTO newcarinfo (etcno, idtrans, oth_province, fld2, fuel_type, statuscode, datetime_tested) VALUES (13, 133, 'PC13', 'HDD13', 'Gasoline', 1, @p0)", #12/10/2026 10:00:00 AM#)
        Dim ds As DataSet = Nothing

        Dim report As DataTable = service.GetReport("13", "2026-12-01", "2026-12-31", "", "", ds).Tables(0)
        Assert.Equal(1, report.Rows.Count)
        Assert.Equal("PLT13", report.Rows(0)("PLATE NO"))
        ' The capping query with fuel GAS, machine PC13 and board HDD13 counts one transaction,
        ' and the total comes back as a Long.
        Dim capping As DataTable = service.GetCapping("13", "2026-12-01", "2026-12-31", "GAS", "PC13", "HDD13", ds).Tables(0)
        Assert.Equal(1L, capping.Rows(0)("total"))
    End Sub

    <Fact>
    Public Sub PlateSearchLooksInEveryTableInTurn()
        ' Each of the three tables holds a different plate, so each lookup below hits only one
        ' table.
        Exec("INSERT INTO lto (plate_no, mv_file_no, mv_owner, chassis_no, engine_no, make, fuel_type, color, classification, year_model) VALUES ('LTO14', 'MV14', 'Pedro', 'CH', 'EN', 'Honda', 'Gas', 'Blue', 'Private', '2019')")
        Exec("INSERT INTO alldata (lname, fname, mname, plate_no, mv_file_no, fuel_type, vehicle_model) VALUES ('Cruz', 'Juan', 'Santos', 'ALL14', 'MV14B', 'Diesel', '2018')")
        Exec("INSERT INTO qf (lname, fname, mname, plate_no, mv_file_no, fuel, classification) VALUES ('Reyes', 'Ana', '', 'QF14', 'MV14C', 'G', 'H')")

        ' A plate found in lto is answered with "YES|"; empty fields show as NI, and year_model
        ' 2019 appears as 1/1/2019. Plates from alldata and qf are answered with "NO|".
        Assert.StartsWith("YES|0|0|0|Pedro|LTO14|MV14|CH|EN|NI|Honda|Gas|Blue|Private|2019|NI|1/1/2019|", service.Get_PLATE_SEARCH("LTO14"))
        Assert.StartsWith("NO|Cruz|Juan|Santos|0|ALL14|MV14B|", service.Get_PLATE_SEARCH("ALL14"))
        ' The qf codes are expanded in the answer: fuel G shows as Gasoline and classification H
        ' as For Hire.
        Assert.StartsWith("NO|Reyes|Ana|0|0|QF14|MV14C|0|0|0|0|Gasoline|0|For Hire|", service.Get_PLATE_SEARCH("QF14"))
        ' A plate found in no table gives "11".
        Assert.Equal("11", service.Get_PLATE_SEARCH("NONE14"))
    End Sub

    <Fact>
    Public Sub XtClientWorksThroughItsSession()
        OpenSchedule()
        Exec("INSERT INTO petcapps (appkey, disabled) VALUES ('XT', 0)")
        ' The app id is generated by the insert above, so it is read back with MAX(appid).
        Exec("INSERT INTO petcappversions (appid, version, disabled) VALUES (@p0, '2.0', 0)", Exec("SELECT MAX(appid) FROM petcapps"))
        Exec("INSERT INTO petcpc (etcno, harddiskid, networkcardid, disabled, eesetting, maxtransactionsperday) VALUES (15, 'HDD15', 'NIC15', 0, 'EE15', 40)")
        ' pcid is generated as well, and the login session below must point to it.
        Dim pcid As Integer = CInt(Exec("SELECT pcid FROM petcpc WHERE harddiskid = 'HDD15'"))
        Exec("INSERT INTO petcusers (username, pw, etcno, userrole, disabled) VALUES ('op15', 'old', 15, 2, 0)")
        ' Session S15 ties user op15 to this PC. Every session-based call below finds its ETC,
        ' user and PC through it.
        Exec("INSERT INTO loginsession (etcno, pcid, username, usersession, ipaddress, appversionid, logintimestamp) VALUES (15, @p0, 'op15', 'S15', '127.0.0.1', 1, @p1)", pcid, Now)
        Exec("INSERT INTO petcop (etcno, lname, fname, mname, tesdaexpiry, disabled) VALUES (15, 'Cruz', 'Juan', 'S', @p0, 0)", Today.AddDays(-1))
        Exec("INSERT INTO etcinfo (etcno, etcname) VALUES (16, 'ETC 16')")
        Exec("INSERT INTO etcinfo (etcno, etcname) VALUES (15, 'ETC 15')")

        Assert.Equal(15, service.PCETCNO(pcid, "XT", "2.0"))
        Assert.Equal(15, service.UserETCNO("op15", "XT", "2.0"))
        Assert.Equal(2, service.GetUserRole("op15"))
        Assert.Equal(1, service.ChangePassword("S15", "old", "new"))
        Assert.Equal("new", Exec("SELECT pw FROM petcusers WHERE username = 'op15'"))
        ' The full name is built as "last, first middle".
        Assert.Equal("Cruz, Juan S", service.GetPETCOP("S15").Tables("PETCOP").Rows(0)("fullname"))
        ' Each Set call answers 1 and the matching Get call reads the value back, so each pair
        ' depends on running in this order.
        Assert.Equal(1, service.SetPCCam("S15", 3))
        Assert.Equal(3, service.GetPCCam("S15"))
        Assert.Equal("EE15", service.GetEE("S15"))
        Assert.Equal(1, service.SetPCMIP("S15", 1, "/mi/gas"))
        Assert.Equal("/mi/gas", service.GetPCMIP("S15", 1))
        Assert.Equal(1, service.SetPCMIT("S15", 5))
        Assert.Equal(5, service.GetPCMIT("S15"))
        ' GetPCMaxTrans reads maxtransactionsperday, 40, from the PC row that the session points
        ' to.
        Assert.Equal(40, service.GetPCMaxTrans("S15"))
        Assert.Equal(0, service.ChangePassword("NO-SESSION", "new", "newer"))
    End Sub

End Class
