Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Net
Imports System.Data
Imports System.Data.Common
Imports System
Imports System.Security.Cryptography
Imports MySql.Data.MySqlClient

''' <summary>
''' Database checks for a login flow: the schedule window, sessions, activation codes, PCs, users,
''' ETCs, app versions and authorisations. Most functions open their own SqlConnection through
''' DBConnect1, run one parameterized statement, read at most the first row, and then close through
''' DBdisConnect1. If DBConnect1 returns False, the function returns its starting value. Exceptions
''' are caught and become a sentinel result, so callers must tell "not found" from "error" by the
''' documented codes.
''' </summary>
Module ModuleServicePlus

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' Service Access Permit Function
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    Public Function IsAccessAllowed() As Boolean
        ' Stays False when the connection cannot be opened, so a database outage denies access.
        Dim mbOK As Boolean = False

        Try
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim dayOfTheWeek As Integer = 0
                Dim strsql As String

                ' .NET numbers Sunday as 0, but petcschedule uses Monday=1 through Sunday=7, so
                ' Sunday falls to the Else branch and becomes 7.
                Select Case Now.DayOfWeek
                    Case DayOfWeek.Monday
                        dayOfTheWeek = 1
                    Case DayOfWeek.Tuesday
                        dayOfTheWeek = 2
                    Case DayOfWeek.Wednesday
                        dayOfTheWeek = 3
                    Case DayOfWeek.Thursday
                        dayOfTheWeek = 4
                    Case DayOfWeek.Friday
                        dayOfTheWeek = 5
                    Case DayOfWeek.Saturday
                        dayOfTheWeek = 6
                    Case Else 'DayOfWeek.Sunday
                        dayOfTheWeek = 7
                End Select
                ' The current time is sent as an "HH:mm:ss" string and BETWEEN includes both ends.
                ' For example, Wednesday at 14:05:00 gives day 3 and matches a row with timefrom
                ' 08:00:00 and timeto 17:00:00; 17:00:00 itself still matches.
                strsql = "SELECT dayoftheweek FROM petcschedule WHERE dayoftheweek=@dayoftheweek AND @timenow BETWEEN timefrom AND timeto;"
                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@dayoftheweek", dayOfTheWeek)
                cmd.Parameters.AddWithValue("@timenow", Now.ToString("HH:mm:ss"))
                rd = cmd.ExecuteReader
                rd.Read()

                ' Any matching schedule row grants access; the column value read is not used.
                If rd.HasRows Then ' If a schedule entry matches, then allowed
                    mbOK = True
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If
        Catch ex As Exception
            mbOK = False
        End Try

        Return mbOK
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' check if usersession is existing in loginsession table
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    Public Function CheckSession(ByVal usersession As String) As Boolean

        Try

            ' Returns False if DBConnect1 fails, if an exception occurs, or if the trimmed session
            ' value has no row in loginsession.
            Dim mbOK As Boolean = False
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT usersession FROM loginsession WHERE usersession=@usersession;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@usersession", usersession.Trim)
                rd = cmd.ExecuteReader
                rd.Read()

                If rd.HasRows Then ' If Session exists, then allowed
                    mbOK = True
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return mbOK

        Catch ex As Exception

            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when the code exists with used above zero, 0 when used is zero, and -1 when the
    ''' code is absent or an exception occurs. It also returns 0 when the connection cannot be
    ''' opened, and a negative used value leaves it at 0.
    ''' </summary>
    Public Function isActivationCodeUsed(ByVal activationcode As String) As Integer
        Try
            Dim activationcodeused As Integer = 0
            Dim dbcn As New SqlConnection
            If (DBConnect1(dbcn) = True) Then
                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT used FROM petcactivationcodes WHERE activationcode=@activationcode LIMIT 1;"
                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@activationcode", activationcode.Trim)
                rd = cmd.ExecuteReader
                rd.Read()
                If rd.HasRows Then 'If activation code found
                    If rd("used") > 0 Then
                        activationcodeused = 1
                    ElseIf rd("used") = 0 Then
                        activationcodeused = 0
                    End If
                Else
                    activationcodeused = -1 'Activation Code not found
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)
            End If
            Return activationcodeused
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The WHERE clause checks and sets in one statement: a code changes only if it is unused,
    ''' issued, and issued to this etcno. The return value is the number of rows changed, 0 if any
    ''' condition fails or the connection cannot be opened, and -1 on an exception.
    ''' </summary>
    Public Function MarkActivationCodeUsed(ByVal activationcode As String, ByVal etcno As Integer) As Integer
        Try
            Dim successzero As Integer = 0
            Dim dbcn As New SqlConnection
            If (DBConnect1(dbcn) = True) Then
                Dim cmd As SqlCommand
                Dim strsql As String = "UPDATE petcactivationcodes SET used=1 WHERE activationcode=@activationcode and used=0 and issued=1 and issuedto=@etcno;"
                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@activationcode", activationcode.Trim)
                cmd.Parameters.AddWithValue("@etcno", etcno)
                successzero = cmd.ExecuteNonQuery()
                cmd.Dispose()
                DBdisConnect1(dbcn)
            End If
            Return successzero
        Catch ex As Exception
            Return -1
        End Try
    End Function
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' check if PC is enabled in the table petcpc
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' etcno = enabled; -1 = not found, disabled or error
    Public Function isPCEnabled(ByVal pcid As Integer) As Integer

        Try
            ' Starts at 0, which is returned if the connection fails; a found PC returns its etcno
            ' instead.
            Dim petcpcenabled As Integer = 0
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT etcno FROM petcpc WHERE pcid=@pcid AND disabled=0;;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@pcid", pcid)
                rd = cmd.ExecuteReader
                rd.Read()

                If rd.HasRows Then ' If PC is found
                    ' The PC's owning etcno is returned so isPCUserETCAllowed can compare it with
                    ' the user's etcno.
                    petcpcenabled = rd("etcno") 'pc is not disabled
                Else
                    petcpcenabled = -1 ' pc not found or disabled
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return petcpcenabled

        Catch ex As Exception

            Return -1

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' check if username is enabled in the table petcusers
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' etcno = enabled; 0 = username disabled; -1 = not found or error

    Public Function isUserEnabled(ByVal username As String, ByVal password As String) As Integer

        Try

            ' A found user returns their etcno, a disabled one 0, and an unknown username/password
            ' pair or an exception -1. A failed connection also returns 0, the same as a disabled
            ' user.
            Dim mbOK As Integer = 0
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                ' Both the username and the password are trimmed before they are matched against
                ' the pw column.
                Dim strsql As String = "SELECT etcno, disabled  FROM petcusers WHERE username=@username AND pw=@password;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@username", username.Trim)
                cmd.Parameters.AddWithValue("@password", password.Trim)
                rd = cmd.ExecuteReader
                rd.Read()

                If rd.HasRows Then ' username is found
                    If rd("disabled") = 0 Then
                        mbOK = rd("etcno") 'username is not disabled
                    Else
                        mbOK = 0 ' username is disabled
                    End If
                Else
                    mbOK = -1
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return mbOK

        Catch ex As Exception

            Return -1

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' check if ETC is registered as enabled in the table petc
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' 0 = not enabled; 1 = enabled; -1 = not found or error
    Public Function isPETCEnabled(ByVal etcno As Integer) As Integer

        Try
            Dim mbOK As Integer = 0
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                ' The inner JOIN needs the ETC's group to exist; an ETC whose groupid matches no
                ' petcgroups row reads as -1 (not found).
                Dim strsql As String = "SELECT petc.disabled AS d1, petcgroups.disabled AS d2 FROM petc JOIN petcgroups ON petcgroups.groupid=petc.groupid WHERE etcno=@etcno;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@etcno", etcno)
                rd = cmd.ExecuteReader
                rd.Read()

                If rd.HasRows Then ' If ETC is found
                    ' The ETC counts as enabled only when both the ETC row and its group row have
                    ' disabled = 0; either flag set gives 0.
                    If rd("d1") = 0 And rd("d2") = 0 Then
                        mbOK = 1
                    Else
                        mbOK = 0
                    End If
                Else
                    mbOK = -1
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return mbOK

        Catch ex As Exception

            Return -1

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' matching user's etcno against pc etcno
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    Public Function isPCUserETCAllowed(ByVal userETCNO As Integer, ByVal pcETCNO As Integer) As Boolean

        Try

            Dim bIsPCUserETCAllowed As Boolean = False

            ' Requiring both values above zero stops the 0 and -1 codes from isUserEnabled and
            ' isPCEnabled from matching each other. For example, user 12 and PC 12 give True, but
            ' user 0 (disabled) and PC 0 give False even though the two are equal.
            If (userETCNO > 0 And pcETCNO > 0) Then
                If userETCNO = pcETCNO Then
                    bIsPCUserETCAllowed = True
                End If
            End If

            Return bIsPCUserETCAllowed

        Catch ex As Exception

            Return False

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' IsAppVerEnabled
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' return appversionid if app version found 
    ' return -1 if no app version found or error
    Public Function isAppVerEnabled(ByVal appkey As String, ByVal AppVer As String) As Integer

        ' Both the application (by appkey) and the specific version must have disabled = 0 for an
        ' id to come back.
        Try
            Dim appversionid As Integer = 0
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT petcappversions.appversionid FROM petcapps JOIN petcappversions ON petcappversions.appid=petcapps.appid WHERE petcapps.disabled = 0 And petcappversions.disabled = 0 AND petcapps.appkey=@appkey AND petcappversions.version=@AppVer;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@appkey", appkey.Trim)
                cmd.Parameters.AddWithValue("@AppVer", AppVer.Trim)
                rd = cmd.ExecuteReader
                rd.Read()
                If rd.HasRows Then ' If app version is found
                    ' The appversionid returned here is what CreateLoginSession stores in the
                    ' session row.
                    appversionid = rd("appversionid") 'record found
                Else
                    appversionid = -1
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return appversionid

        Catch ex As Exception

            Return -1

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' create entry in loginsession table
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    Public Function CreateLoginSession(ByVal etcno As Integer, ByVal pcid As Integer, ByVal username As String, ByVal usersession As String, ByVal ipaddress As String, ByVal appversionid As Integer) As Boolean

        ' Returns True when the connection opens and the INSERT raises no exception. It returns
        ' False on an exception or when DBConnect1 fails.
        Try

            Dim mbOKxx As Boolean = False
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim strsql As String = "INSERT INTO loginsession (etcno,pcid,username,usersession,ipaddress,appversionid,logintimestamp) VALUES (@etcno,@pcid,@username,@usersession,@ipaddress,@appversionid,@logintimestamp);"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@etcno", etcno)
                cmd.Parameters.AddWithValue("@pcid", pcid)
                cmd.Parameters.AddWithValue("@username", username.Trim)
                cmd.Parameters.AddWithValue("@usersession", usersession.Trim)
                cmd.Parameters.AddWithValue("@ipaddress", ipaddress.Trim)
                cmd.Parameters.AddWithValue("@appversionid", appversionid)
                ' The timestamp parameter is given the DateTime type explicitly and set from the
                ' server's local clock.
                cmd.Parameters.Add("@logintimestamp", SqlDbType.DateTime)
                cmd.Parameters("@logintimestamp").Value = Now
                mbOKxx = (cmd.ExecuteNonQuery <> 0)
                cmd.Dispose()
                DBdisConnect1(dbcn)
                mbOKxx = True

            End If

            Return mbOKxx

        Catch ex As Exception

            Return False

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' Destroy all existing sessions with the same username or pcid
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    Public Function DestroyLoginSession(ByVal username As String, ByVal PCID As Integer) As Boolean


        ' Deleting on either key removes every session of this user on any PC and every session of
        ' any user on this PC. The function returns True whenever the connection opens and the
        ' DELETE raises no exception, even if no rows were removed.
        Try

            Dim mbOKxx As Boolean = False
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim strsql As String = "DELETE FROM loginsession WHERE username=@username or pcid=@pcid;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@username", username.Trim)
                cmd.Parameters.AddWithValue("@pcid", PCID)
                mbOKxx = (cmd.ExecuteNonQuery <> 0)
                cmd.Dispose()
                DBdisConnect1(dbcn)
                mbOKxx = True

            End If

            Return mbOKxx

        Catch ex As Exception

            Return False

        End Try
    End Function

    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""    
    ' insert transaction into database
    '""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""""
    Public Function InsertTransaction(ByRef MVDS As DataSet) As Integer
        Dim ref As String = ""
        Dim dbcn As New SqlConnection

        Try

            Dim x As DataRow
            ' The dataset must hold a table named mvtdata with at least one row; a missing table
            ' or an empty one raises an exception, and the function returns -1.
            x = MVDS.Tables("mvtdata").Rows(0)

            If (DBConnect1(dbcn)) Then
                ref = x.Item("xsengineno")
                DBdisConnect1(dbcn)
            End If
            ref = 26

            x = Nothing

            Return CInt(ref)
        Catch ex As Exception

            Return -1

        End Try
    End Function

    ''' <summary>
    ''' The session fields are copied into us only when a row matches. When none matches, us keeps
    ''' whatever the caller passed, so it should first be set with sessionstructinit.
    ''' </summary>
    Public Function CheckLoginSession(ByVal usersession As String, ByRef us As sessionstruct) As Boolean

        Try

            Dim mbOKxx As Boolean = False
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT * FROM tblconfig;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@usersession", usersession.Trim)
                rd = cmd.ExecuteReader
                rd.Read()
                rd.Close()
                cmd.Dispose()

                ' Only the first matching row is read, so a duplicate usersession value fills us
                ' from whichever row the server returns first.
                strsql = "SELECT etcno,pcid,username,usersession,ipaddress,appversionid,logintimestamp FROM loginsession WHERE usersession=@usersession;"
                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@usersession", usersession.Trim)
                rd = cmd.ExecuteReader
                rd.Read()
                If rd.HasRows Then ' If Session exists, fill it in
                    us.etcno = rd("etcno")
                    us.pcid = rd("pcid")
                    us.username = rd("username")
                    us.usersession = rd("usersession")
                    us.ipaddress = rd("ipaddress")
                    ' The integer column is converted into the String field appversionid of
                    ' sessionstruct.
                    us.appversionid = rd("appversionid")
                    us.logintimestamp = rd("logintimestamp")
                    mbOKxx = True
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)


            End If

            Return mbOKxx

        Catch ex As Exception

            Return False

        End Try
    End Function


    Public Function GetUserfromSession(ByVal usersession As String) As String

        Try

            ' Returns an empty string when the session is missing, when the connection cannot be
            ' opened, or on an exception.
            Dim mbOK As String = ""
            Dim dbcn As New SqlConnection

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String = "SELECT username FROM loginsession WHERE usersession=@usersession;"

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@usersession", usersession.Trim)
                rd = cmd.ExecuteReader
                rd.Read()

                If rd.HasRows Then ' usersession is found
                    mbOK = rd("username") 'usersession
                Else
                    mbOK = "" ' usersession not found
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)

            End If

            Return mbOK

        Catch ex As Exception

            Return ""

        End Try
    End Function

    ' Get Active Auth of ETC
    Public Function IsETCAuthExpired(etcno As Integer) As Integer
        Try
            Dim ret As Integer
            Dim dbcn As New SqlConnection
            ret = 0

            If (DBConnect1(dbcn) = True) Then

                Dim cmd As SqlCommand
                Dim rd As SqlDataReader
                Dim strsql As String
                ' Each branch yields a constant, so UNION collapses several matching rows from one
                ' source into a single value, and each authorisation is counted at most once.
                strsql = "SELECT SUM(cauth) AS Auth " & _
                     "FROM ( " & _
                     "(SELECT 1 AS cauth FROM petc WHERE etcno=@etcno AND @today BETWEEN DOTCLTO_StartDate AND DOTCLTO_ExpiryDate) " & _
                     "UNION  " & _
                     "(SELECT 4 AS cauth FROM petc WHERE etcno=@etcno AND @today BETWEEN DTI_StartDate AND DTI_ExpiryDate) " & _
                     "UNION  " & _
                     "(SELECT 7 AS cauth FROM petcop WHERE etcno=@etcno AND MVECT_ExpiryDate >= @today LIMIT 1)) AS t; "

                cmd = New SqlCommand(strsql, dbcn)
                cmd.Parameters.AddWithValue("@etcno", etcno)
                ' Today is passed as a "yyyy-MM-dd" string, and the BETWEEN ranges include the
                ' start and expiry days.
                cmd.Parameters.AddWithValue("@today", Now.ToString("yyyy-MM-dd"))
                rd = cmd.ExecuteReader
                rd.Read()
                If rd.HasRows Then
                    ' SUM over no rows gives NULL, which is mapped to 0.
                    ret = IIf(IsDBNull(rd("Auth")), 0, rd("Auth"))
                Else
                    ret = 0
                End If
                rd.Close()
                cmd.Dispose()
                DBdisConnect1(dbcn)
            End If
            Return ret
        Catch ex As Exception
            Return 0
        End Try
    End Function

End Module
