Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports MySql.Data.MySqlClient


''' <summary>
''' SOAP service whose database methods each open their own MySQL connection to the server named in
''' My.Settings.DatabaseServer, run caller-supplied or built SQL, and report results as plain
''' strings. "NoData" usually means failure or no rows, and "YES" means a write succeeded; every
''' connection that gets opened is closed in a Finally block.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
Public Class MyWebService
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns a constant string without touching the database, so a caller can check that the
    ''' service answers.
    ''' </summary>
    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World For Welmevia"
    End Function

    ''' <summary>
    ''' Gives the same constant reply as HelloWorld; no other work is performed.
    ''' </summary>
    <WebMethod()> _
    Public Function WelmeviaTryFTP() As String
        Return "Hello World For Welmevia"
    End Function

    ''' <summary>
    ''' Gives the same constant reply as HelloWorld.
    ''' </summary>
    <WebMethod()> _
    Public Function FramWork4Test() As String
        Return "Hello World For Welmevia"
    End Function




    ''' <summary>
    ''' Runs SqlStr as a query; with MyType "1" it joins the first column of every row with "|", so
    ''' rows a, b, c give "a|b|c". Any other MyType leaves the reader unread and returns "NoData",
    ''' as does an empty result.
    ''' </summary>
    <WebMethod()> _
    Public Function GetAnyData(ByVal ServerProperties As String, ByVal SqlStr As String, ByVal MyType As String) As String

        ' "NoData" is both the starting value and the reply whenever nothing is read or the method
        ' exits early.
        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        ' Built from year, month and day only, so the time of day never matters and the cutoff day
        ' itself still proceeds through Case 0.
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        ' Cutoff guard: CompareTo returns -1 once today is past the fixed cutoff date, and the
        ' method then returns "NoData" before any database work. The same guard opens every
        ' database method below.
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData

            Case 0
                Conditionstring = "is the same time asYou Can Proceed"

            Case 1
                Conditionstring = "is later thanYou Can Proceed"

        End Select

        ' ServerProperties needs at least four comma-separated fields; with fewer, the indexing
        ' below throws before the Try and the exception leaves the web method.
        Dim ArrayServerProperties As String() = Split(ServerProperties, ",")

        Dim ServerIP As String = ArrayServerProperties(0)
        Dim ServerUserName As String = ArrayServerProperties(1)
        Dim Serverpassword As String = ArrayServerProperties(2)
        Dim ServerNumber As String = ArrayServerProperties(3)

        ' The connection is created outside the Try so the Finally can always close it.
        Dim connection As MySqlConnection = New MySqlConnection

        Try


            ' A blank or whitespace-only third field skips opening the connection, so
            ' ExecuteReader below throws and the reply comes back as "NoData".
            If Trim(Serverpassword) = "" Then


            Else

                ' The server comes from My.Settings.DatabaseServer; the database, account, port
                ' and utf8 charset are fixed in this string.
                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If


            Dim CommandHandle As New MySqlCommand(SqlStr, connection)
            Dim ReaderHandle As MySqlDataReader


            ReaderHandle = CommandHandle.ExecuteReader

            If MyType = "0" Then


            ElseIf MyType = "1" Then


                While ReaderHandle.Read

                    ' The first row replaces the "NoData" placeholder, and later rows are appended
                    ' after a "|" separator.
                    If RetrunedData = "NoData" Then
                        RetrunedData = ReaderHandle.GetString(0)
                    Else
                        RetrunedData = RetrunedData & "|" & ReaderHandle.GetString(0)
                    End If


                End While


            ElseIf MyType = "2" Then

            End If

            ReaderHandle.Close()


            Return RetrunedData

        Catch ex As Exception

        Finally

            ' This runs on both the normal Return and the swallowed-exception path.
            connection.Close()

        End Try
        ' Reached only after an exception, whose empty Catch swallows it; the reply is "NoData" or
        ' whatever rows were joined before the failure.
        Return RetrunedData


    End Function
    ''' <summary>
    ''' Runs SqlStr and returns the first column of the last row read, or "NoData" when there are no
    ''' rows; for example, rows x, y give "y".
    ''' </summary>
    <WebMethod()> _
  Public Function GetMsg(ByVal ServerProperties As String, ByVal SqlStr As String) As String
        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select

        Dim ArrayServerProperties As String() = Split(ServerProperties, ",")

        Dim ServerIP As String = ArrayServerProperties(0)
        Dim ServerUserName As String = ArrayServerProperties(1)
        Dim Serverpassword As String = ArrayServerProperties(2)
        Dim ServerNumber As String = ArrayServerProperties(3)

        Dim connection As MySqlConnection = New MySqlConnection

        Try


            ' This is the same blank-password branch as GetAnyData: the connection stays closed
            ' and the Catch returns "NoData".
            If Trim(Serverpassword) = "" Then
            Else
                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If

            Dim CommandHandle As New MySqlCommand(SqlStr, connection)
            Dim ReaderHandle As MySqlDataReader
            ReaderHandle = CommandHandle.ExecuteReader
            While ReaderHandle.Read
                ' Each row overwrites the previous value, so only the last row survives.
                RetrunedData = ReaderHandle.GetString(0)
            End While
            ReaderHandle.Close()
            Return RetrunedData
        Catch ex As Exception
            ' An exception during reading returns the last value read so far, not necessarily
            ' "NoData".
            Return RetrunedData
        Finally
            connection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one registration row for MyCurrentUser and MsgToSend, then runs the caller's
    ''' follow-up statements with its new id, all inside one transaction so they are committed only
    ''' together.
    ''' </summary>
    <WebMethod()> _
  Public Function FillUserRequest(ByVal ServerProperties As String, ByVal SqlStr As String, ByVal MyType As String, ByVal MyCurrentUser As String, ByVal MsgToSend As String) As String
        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select

        Dim ArrayServerProperties As String() = Split(ServerProperties, ",")

        Dim ServerIP As String = ArrayServerProperties(0)
        Dim ServerUserName As String = ArrayServerProperties(1)
        Dim Serverpassword As String = ArrayServerProperties(2)
        Dim ServerNumber As String = ArrayServerProperties(3)

        Dim PeriorityId As Integer
        Dim ListOfRequests As New List(Of String)
        Dim connection As MySqlConnection = New MySqlConnection

        Try


            If Trim(Serverpassword) = "" Then


            Else

                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If

            ' BeginTransaction needs an open connection, so the blank-password branch fails here
            ' and returns "NoData".
            Dim Transaction As MySqlTransaction = connection.BeginTransaction
            Dim CommandHandle As New MySqlCommand("INSERT INTO periorityregisteration(UserID,Msg) VALUE (@UserID,@Msg); SELECT @@IDENTITY", connection, Transaction)
            CommandHandle.Parameters.AddWithValue("@UserID", MyCurrentUser)
            CommandHandle.Parameters.AddWithValue("@Msg", MsgToSend)

            PeriorityId = CInt(CommandHandle.ExecuteScalar)
            ' A SqlStr of exactly "NoData" means there are no follow-up statements, so only the
            ' registration row is committed.
            If SqlStr.Equals("NoData") Then

            Else
                ' Each occurrence of the triple 'PeriorityId','No','NotSetYet' gets the new id in
                ' place of the quoted name; with id 42 it becomes 42,'No','NotSetYet'.
                Dim SqlForPhones As String = SqlStr.Replace("'PeriorityId','No','NotSetYet'", PeriorityId.ToString & ",'No','NotSetYet'")
                ' Statements are separated by "*|*"; "A*|*B*|*" splits into A, B and an empty
                ' piece, which the loop skips.
                Dim arrayOfSqlRequests As String() = Split(SqlForPhones, "*|*")

                For f As Integer = 0 To arrayOfSqlRequests.Length - 1
                    If arrayOfSqlRequests(f) = "" Then

                    Else


                        ' Every statement joins the same transaction, so a failure in any of them
                        ' prevents the commit.
                        Dim IORequest As New MySqlCommand(arrayOfSqlRequests(f), connection, Transaction)


                        IORequest.ExecuteNonQuery()
                    End If


                Next

            End If

            ' Reached only when the insert and every follow-up statement succeeded.
            Transaction.Commit()
            RetrunedData = "YES"
            Return RetrunedData

        Catch ex As Exception
            ' On any exception Commit is never called and the reply stays "NoData".
            Return RetrunedData
        Finally

            connection.Close()


        End Try

        Return RetrunedData

    End Function

    ''' <summary>
    ''' Inserts a row for CurrentMobile stamped with the server's local time split into separate
    ''' fields; unlike the methods above, it always opens the connection.
    ''' </summary>
    <WebMethod()> _
 Public Function UpdateOnlineMobile(ByVal CurrentMobile As String) As String

        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select
        Dim connection As MySqlConnection = New MySqlConnection
        Try
            connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
            connection.Open()
            ' Now is read once so that all six time parts come from the same instant.
            Dim TimeNow As DateTime = Now
            ' Time parts are inlined as quoted, unpadded numbers, so 9:05:07 is written as
            ' '9','5','7'; only the mobile value is passed as a parameter.
            Dim cmd As New MySqlCommand("INSERT INTO onlinemobiles (Mobile,Day,Month,Year,Hour,Minute,Second) VALUE (@Mobile,'" & TimeNow.Day & "','" & TimeNow.Month & "','" & TimeNow.Year & "','" & TimeNow.Hour & "','" & TimeNow.Minute & "','" & TimeNow.Second & "')", connection)
            cmd.Parameters.AddWithValue("@Mobile", CurrentMobile)
            cmd.ExecuteNonQuery()

            RetrunedData = "YES"
            Return RetrunedData
        Catch ex As Exception
            Return RetrunedData
        Finally
            connection.Close()
        End Try
        Return RetrunedData
    End Function



    ''' <summary>
    ''' Runs each "*|*"-separated statement of SqlStr and then MyUpdateUsedMsgCount without a
    ''' transaction, so a failure partway leaves the earlier statements applied while the reply is
    ''' "NoData".
    ''' </summary>
    <WebMethod()> _
Public Function ExecuteUserRequestOld(ByVal ServerProperties As String, ByVal SqlStr As String, ByVal MyType As String, ByVal MyCurrentUser As String, ByVal MyUpdateUsedMsgCount As String) As String

        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select

        Dim ArrayServerProperties As String() = Split(ServerProperties, ",")

        Dim ServerIP As String = ArrayServerProperties(0)
        Dim ServerUserName As String = ArrayServerProperties(1)
        Dim Serverpassword As String = ArrayServerProperties(2)
        Dim ServerNumber As String = ArrayServerProperties(3)

        Dim connection As MySqlConnection = New MySqlConnection

        Try


            If Trim(Serverpassword) = "" Then


            Else

                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If


            ' Empty pieces from leading, trailing or doubled separators are skipped below.
            Dim ArrayOfSql As String() = Split(SqlStr, "*|*")

            For f As Integer = 0 To ArrayOfSql.Length - 1
                If ArrayOfSql(f) = "" Then

                Else
                    Dim LetUpdateFromSms As New MySqlCommand(ArrayOfSql(f), connection)

                    LetUpdateFromSms.ExecuteNonQuery()

                End If


            Next

            ' This runs only after every split statement succeeded, as a separate statement on the
            ' same connection.
            Dim cntStatus As New MySqlCommand(MyUpdateUsedMsgCount, connection)
            cntStatus.ExecuteNonQuery()
            RetrunedData = "YES"

            Return RetrunedData

        Catch ex As Exception

            Return RetrunedData

        Finally

            connection.Close()


        End Try
        Return RetrunedData


    End Function

    ''' <summary>
    ''' Claims up to Limitation unassigned requests on NetWork for PhoneNumber, then returns this
    ''' phone's pending rows as ready-made INSERT statements joined by "|".
    ''' </summary>
    <WebMethod()> _
    Public Function ReserveUserRequest(ByVal PhoneNumber As String, ByVal NetWork As String, ByVal Limitation As String) As String

        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select
        ' This local is a fixed non-blank value, so the test below always takes the Else branch
        ' and opens the connection.
        Dim ServerUserName As String = "Welmevia"


        Dim connection As MySqlConnection = New MySqlConnection

        Try


            If Trim(ServerUserName) = "" Then


            Else

                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If
            ' Rows whose SendFromMobile is 'NotSetYet' or NULL are stamped with PhoneNumber in
            ' ascending ID order, at most Limitation of them; Limitation "5" claims the five
            ' lowest-ID free rows.
            Dim HandleRows As New MySqlCommand("Update userrequest Set SendFromMobile = @PhoneNumber Where Network = @NetWork And ( SendFromMobile = 'NotSetYet' Or SendFromMobile Is Null ) Order By ID  LIMIT @Limitation", connection)
            HandleRows.Parameters.AddWithValue("@PhoneNumber", PhoneNumber)
            HandleRows.Parameters.AddWithValue("@NetWork", NetWork)
            ' CInt throws on non-numeric text such as "abc", and the Catch then returns "NoData"
            ' before the update runs.
            HandleRows.Parameters.AddWithValue("@Limitation", CInt(Limitation))

            HandleRows.ExecuteNonQuery()
            ' For rows held by this phone on this network with Status 'No', including ones claimed
            ' by earlier calls and only those with a matching registration row, this builds a text
            ' INSERT per row, newest ID first and capped by Limitation. Text columns are wrapped
            ' in CHAR(39) quotes and each statement ends with CHAR(13), CHAR(10); CONCAT yields
            ' NULL if any joined column is NULL.
            Dim SelectSqlForPhones As String = "SELECT  CONCAT('Insert Into SpainPhoneUserRequest (ID,User,Mobile,NetWork,PeriorityId,Status,SendFromMobile,Msg) Values(' , Cast(userrequest.ID As CHAR(50)) ,  ',' ,   CHAR(39) , User , CHAR(39) , ',' ,  CHAR(39) , Mobile , CHAR(39)  , ',' ,   CHAR(39) , Network , CHAR(39)  , ','  , Cast(userrequest.PeriorityId As CHAR(50)) ,  ',' ,  CHAR(39) , Status , CHAR(39)  ,  ',' ,  CHAR(39) , SendFromMobile , CHAR(39) ,  ',' ,  CHAR(39) , Msg , CHAR(39)  ,')' , CHAR(13) , CHAR(10))  FROM  userrequest Inner Join periorityregisteration On userrequest.PeriorityId = periorityregisteration.PeriorityId Where Network = @NetWork And SendFromMobile = @PhoneNumber And Status = 'No' Order By ID  Desc LIMIT  @Limitation"

            Dim CommandHandle As New MySqlCommand(SelectSqlForPhones, connection)
            CommandHandle.Parameters.AddWithValue("@NetWork", NetWork)
            CommandHandle.Parameters.AddWithValue("@PhoneNumber", PhoneNumber)
            CommandHandle.Parameters.AddWithValue("@Limitation", CInt(Limitation))

            Dim ReaderHandle As MySqlDataReader


            ReaderHandle = CommandHandle.ExecuteReader

            While ReaderHandle.Read

                ' This uses the same joining rule as GetAnyData: the first statement replaces
                ' "NoData", and later ones follow a "|".
                If RetrunedData = "NoData" Then
                    RetrunedData = ReaderHandle.GetString(0)
                Else
                    RetrunedData = RetrunedData & "|" & ReaderHandle.GetString(0)
                End If


            End While

            Return RetrunedData

        Catch ex As Exception

            ' An exception after the UPDATE still leaves those rows claimed, because nothing here
            ' runs in a transaction.
            Return RetrunedData

        Finally

            connection.Close()


        End Try
        Return RetrunedData


    End Function
    ''' <summary>
    ''' Executes SqlStr with ExecuteNonQuery and replies "YES" whenever it raises no exception,
    ''' regardless of how many rows it changed.
    ''' </summary>
    <WebMethod()> _
  Public Function ExecuteUserRequest(ByVal SqlStr As String) As String

        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)

        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select

        ' As in ReserveUserRequest, this fixed non-blank value means the connection is always
        ' opened.
        Dim ServerUserName As String = "Welmevia"


        Dim connection As MySqlConnection = New MySqlConnection

        Try


            If Trim(ServerUserName) = "" Then
            Else

                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                connection.Open()
            End If

            Dim CommandHandle As New MySqlCommand(SqlStr, connection)
            CommandHandle.ExecuteNonQuery()
            RetrunedData = "YES"

            Return RetrunedData

        Catch ex As Exception

            Return RetrunedData

        Finally

            connection.Close()


        End Try
        Return RetrunedData


    End Function

    ''' <summary>
    ''' For MyType "3", builds a comma-separated profile from the user row, credit amounts and a
    ''' count of requests with Status 'Yes', ending in "Success". Other MyType values run SqlStr
    ''' without reading it and reply "NoData".
    ''' </summary>
    <WebMethod()> _
    Public Function GetUser(ByVal ServerProperties As String, ByVal SqlStr As String, ByVal MyType As String) As String
        ' retVal carries the user row's first column into the two follow-up queries, and it stays
        ' "0" when SqlStr returns no rows.
        Dim retVal As String = "0"
        Dim RetrunedData As String = "NoData"
        Dim CurrentDate As DateTime = New DateTime(2099, 6, 11)
        Dim Conditionstring As String
        Dim DelayedDate As DateTime = New DateTime(Now.Year, Now.Month, Now.Day)
        Select Case CurrentDate.CompareTo(DelayedDate)
            Case -1
                Conditionstring = "is earlier thanMust Stop And Return"
                Return RetrunedData
            Case 0
                Conditionstring = "is the same time asYou Can Proceed"
            Case 1
                Conditionstring = "is later thanYou Can Proceed"
        End Select

        Dim connection As MySqlConnection = New MySqlConnection
        Dim ArrayServerProperties As String() = Split(ServerProperties, ",")

        Dim ServerIP As String = ArrayServerProperties(0)
        Dim ServerUserName As String = ArrayServerProperties(1)
        Dim Serverpassword As String = ArrayServerProperties(2)
        Dim ServerNumber As String = ArrayServerProperties(3)

        Try

            If Trim(Serverpassword) = "" Then
            Else
                connection.ConnectionString = "DATABASE=smsr;SERVER=" & My.Settings.DatabaseServer & ";user id=android;password=" & "YOUR_DB_PASSWORD" & ";port=3306;charset=utf8"
                ' Unlike the other methods, a failed Open is reported as "connOpen :" followed by
                ' the exception message.
                Try
                    connection.Open()

                Catch ex As Exception
                    RetrunedData = "connOpen :" & ex.Message
                    Return RetrunedData
                End Try
            End If

            Dim CommandHandle As New MySqlCommand(SqlStr, connection)
            Dim ReaderHandle As MySqlDataReader
            ReaderHandle = CommandHandle.ExecuteReader
            If MyType = "0" Then
            ElseIf MyType = "1" Then
            ElseIf MyType = "2" Then
            ElseIf MyType = "3" Then
                While ReaderHandle.Read
                    retVal = ReaderHandle.GetString(0)
                    ' Column 3 is written twice and only the last row is kept; a row 17, …, x
                    ' gives "17,x,x,".
                    RetrunedData = ReaderHandle.GetString(0) & "," & ReaderHandle.GetString(3) & "," & ReaderHandle.GetString(3) & ","
                End While
                ' The reader is closed before the next command runs, since the connection can
                ' serve only one open reader at a time.
                ReaderHandle.Close()

                Dim ReadCredit As New MySqlCommand("Select * From credit Where user_uid = @UserUid", connection)
                ReadCredit.Parameters.AddWithValue("@UserUid", retVal)
                Dim readerCredit As MySqlDataReader
                readerCredit = ReadCredit.ExecuteReader
                While readerCredit.Read
                    ' The third column of every credit row is appended with a trailing comma.
                    RetrunedData = RetrunedData & readerCredit.GetString(2) & ","
                End While
                readerCredit.Close()

                ' With no user row, the appended values follow "NoData" directly; no credits and a
                ' count of 0 give "NoData0,Success".
                Dim cntStatus As New MySqlCommand("Select Count(*) From userrequest Where User = @User And Status = 'Yes' ", connection)
                cntStatus.Parameters.AddWithValue("@User", retVal)

                Dim readerStatus As MySqlDataReader
                readerStatus = cntStatus.ExecuteReader
                While readerStatus.Read
                    ' Count(*) returns exactly one row; traced, "17,x,x," plus credit 50 and count
                    ' 3 gives "17,x,x,50,3,Success".
                    RetrunedData = RetrunedData & readerStatus.GetString(0) & ",Success"
                End While
                readerStatus.Close()

            End If



            Return RetrunedData
        Catch ex As MySqlException
            ' Only MySqlException is caught here; any other exception still closes the connection
            ' in the Finally but reaches the caller.
            Return RetrunedData

        Finally
            connection.Close()

        End Try
        Return RetrunedData

    End Function



End Class
