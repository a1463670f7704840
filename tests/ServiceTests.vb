Imports System.Net.Http
Imports System.Xml.Linq
Imports Xunit

' Talks to the site that run.sh starts on http://127.0.0.1:8080/, as phones and clients do.
' Each test makes its own rows, told apart by its own Tag.
Public Class ServiceTests
    ''' <summary>
    ''' One client is shared by every test, and its base address ends in a slash, so relative paths
    ''' such as "MyWebService.asmx/GetMsg" are appended to it rather than replacing the last
    ''' segment.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}
    Private Const Db As String = "ip,user,pw,1"
    ''' <summary>
    ''' Twelve hex characters from a fresh GUID, so each test instance stamps its rows with a value
    ''' no other instance shares.
    ''' </summary>
    Private ReadOnly Tag As String = Guid.NewGuid().ToString("N").Substring(0, 12)

    ''' <summary>
    ''' Fields come in name/value pairs: an odd count throws at fields(i + 1). A non-success status
    ''' throws. Otherwise the root element's text, with its XML wrapper removed, becomes the answer.
    ''' </summary>
    Private Shared Function Post(method As String, ParamArray fields As String()) As String
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For i = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim response = Client.PostAsync("MyWebService.asmx/" & method, New FormUrlEncodedContent(pairs)).Result
        Return XDocument.Parse(response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result).Root.Value
    End Function

    ''' <summary>
    ''' The fill test shows the rows this read returns joined by "|", so queries here compare
    ''' against that joined form.
    ''' </summary>
    Private Shared Function Query(sql As String) As String
        Return Post("GetAnyData", "ServerProperties", Db, "SqlStr", sql, "MyType", "1")
    End Function

    Private Function Fill(msg As String, ParamArray mobiles As String()) As String
        ' Tag fills both User and Network, so the reserve test can claim these rows by network.
        ' The fill test's join only matches if the service replaces the literal 'PeriorityId' with
        ' the new message's id.
        Dim inserts = mobiles.Select(Function(m) "INSERT INTO userrequest (User,Mobile,Network,PeriorityId,Status,SendFromMobile) VALUES ('" & Tag & "','" & m & "','" & Tag & "','PeriorityId','No','NotSetYet')")
        ' Statements are joined with "*|**|*". With no mobiles, "NoData" is sent, and the message
        ' alone is still registered.
        Return Post("FillUserRequest", "ServerProperties", Db, "SqlStr", If(mobiles.Length = 0, "NoData", String.Join("*|**|*", inserts)),
                    "MyType", "0", "MyCurrentUser", Tag, "MsgToSend", msg)
    End Function

    <Fact>
    Public Sub DefaultPageRendersItsForm()
        Assert.Contains("id=""form1""", Client.GetStringAsync("").Result)
    End Sub

    <Fact>
    Public Sub GreetingProbesAnswerOverPostAndSoap()
        For Each method In {"HelloWorld", "WelmeviaTryFTP", "FramWork4Test"}
            Assert.Equal("Hello World For Welmevia", Post(method))
        Next
        ' A SOAP 1.1 envelope in the tempuri namespace; Root.Value gathers the text of the whole
        ' envelope, which is just the greeting.
        Dim envelope = "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><HelloWorld xmlns=""http://tempuri.org/"" /></soap:Body></soap:Envelope>"
        Dim request As New HttpRequestMessage(HttpMethod.Post, "MyWebService.asmx") With {.Content = New StringContent(envelope, Text.Encoding.UTF8, "text/xml")}
        request.Headers.Add("SOAPAction", """http://tempuri.org/HelloWorld""")
        Assert.Equal("Hello World For Welmevia", XDocument.Parse(Client.SendAsync(request).Result.Content.ReadAsStringAsync().Result).Root.Value)
        ' The WSDL must list each operation by name, whatever it answers.
        Dim wsdl = Client.GetStringAsync("MyWebService.asmx?wsdl").Result
        For Each method In {"GetAnyData", "GetMsg", "FillUserRequest", "UpdateOnlineMobile", "ExecuteUserRequestOld", "ReserveUserRequest", "ExecuteUserRequest", "GetUser"}
            Assert.Contains("operation name=""" & method & """", wsdl)
        Next
    End Sub

    <Fact>
    Public Sub FillUserRequestRegistersTheMessageThenItsRequests()
        Assert.Equal("YES", Fill("hello", "111", "222"))
        Assert.Equal("YES", Fill("alone"))
        Assert.Equal("111 hello|222 hello", Query("SELECT CONCAT(Mobile,' ',Msg) FROM userrequest Inner Join periorityregisteration On userrequest.PeriorityId = periorityregisteration.PeriorityId WHERE User='" & Tag & "' ORDER BY ID"))
        ' Ordering by PeriorityId yields "hello" before "alone", so ids grow in the order the
        ' messages were filled.
        Assert.Equal("hello|alone", Query("SELECT Msg FROM periorityregisteration WHERE UserID='" & Tag & "' ORDER BY PeriorityId"))
    End Sub

    <Fact>
    Public Sub GetAnyDataAnswersNoDataWhenNothingIsReadOrNoPasswordIsGiven()
        Fill("hello", "111")
        Assert.Equal("NoData", Query("SELECT Mobile FROM userrequest WHERE User='" & Tag & "' AND Mobile='222'"))
        ' Same query as a working read, but with the third ServerProperties field left empty.
        Assert.Equal("NoData", Post("GetAnyData", "ServerProperties", "ip,user,,1", "SqlStr", "SELECT Mobile FROM userrequest WHERE User='" & Tag & "'", "MyType", "1"))
    End Sub

    <Fact>
    Public Sub GetMsgAnswersTheLastRow()
        Fill("first")
        Fill("second")
        ' Both messages match; GetMsg is expected to give only the last one, "second".
        Assert.Equal("second", Post("GetMsg", "ServerProperties", Db, "SqlStr", "SELECT Msg FROM periorityregisteration WHERE UserID='" & Tag & "' ORDER BY PeriorityId"))
    End Sub

    <Fact>
    Public Sub UpdateOnlineMobileRecordsTheMobileWithTheTime()
        Assert.Equal("YES", Post("UpdateOnlineMobile", "CurrentMobile", Tag))
        ' "d/M/yyyy" drops leading zeros, matching the stored numeric Day, Month and Year joined
        ' by "/".
        Assert.Equal(Now.ToString("d/M/yyyy"), Query("SELECT CONCAT_WS('/',Day,Month,Year) FROM onlinemobiles WHERE Mobile='" & Tag & "'"))
    End Sub

    <Fact>
    Public Sub ReserveUserRequestGivesUpToTheLimitOfItsNetworkToThePhone()
        Fill("hi", "1", "2", "3")
        Dim lines = Post("ReserveUserRequest", "PhoneNumber", "p" & Tag, "NetWork", Tag, "Limitation", "2").Split("|"c)
        Assert.Equal(2, lines.Length)
        For i = 0 To 1
            Assert.Matches("^Insert Into SpainPhoneUserRequest \(ID,User,Mobile,NetWork,PeriorityId,Status,SendFromMobile,Msg\) Values\(\d+,'" & Tag & "','" & (2 - i) & "','" & Tag & "',\d+,'No','p" & Tag & "','hi'\)\s*$", lines(i))
        Next
        ' A network with no pending rows answers "NoData".
        Assert.Equal("NoData", Post("ReserveUserRequest", "PhoneNumber", "p" & Tag, "NetWork", "other" & Tag, "Limitation", "5"))
        ' Only the two reserved rows now name the phone; row 3 keeps "NotSetYet".
        Assert.Equal("p" & Tag & "|p" & Tag & "|NotSetYet", Query("SELECT SendFromMobile FROM userrequest WHERE User='" & Tag & "' ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub ExecuteUserRequestRunsTheStatementOrAnswersNoData()
        Fill("hi", "1")
        Assert.Equal("YES", Post("ExecuteUserRequest", "SqlStr", "UPDATE userrequest SET Status='Yes' WHERE User='" & Tag & "'"))
        Assert.Equal("Yes", Query("SELECT Status FROM userrequest WHERE User='" & Tag & "'"))
        ' A failing statement yields "NoData" rather than an HTTP error.
        Assert.Equal("NoData", Post("ExecuteUserRequest", "SqlStr", "UPDATE nosuchtable SET Status='Yes'"))
    End Sub

    <Fact>
    Public Sub ExecuteUserRequestOldRunsEachStatementThenTheCount()
        Dim insert = "INSERT INTO credit (user_uid,credit) VALUES ('" & Tag & "',{0})"
        Assert.Equal("YES", Post("ExecuteUserRequestOld", "ServerProperties", Db, "SqlStr", String.Format(insert, 10) & "*|**|*" & String.Format(insert, 20),
                                 "MyType", "0", "MyCurrentUser", Tag, "MyUpdateUsedMsgCount", "UPDATE credit SET credit=credit-1 WHERE user_uid='" & Tag & "'"))
        ' "9|19" shows the count update ran once, after both inserts. Running it after each insert
        ' would give 10→9→8 and 20→19, or "8|19".
        Assert.Equal("9|19", Query("SELECT credit FROM credit WHERE user_uid='" & Tag & "' ORDER BY ID"))
    End Sub

    <Fact>
    Public Sub GetUserAnswersTheUserItsCreditAndItsSentCount()
        Fill("hi", "1", "2")
        ' Return values are ignored; these two calls only set up one row marked Yes and a credit
        ' of 40.
        Post("ExecuteUserRequest", "SqlStr", "UPDATE userrequest SET Status='Yes' WHERE User='" & Tag & "' AND Mobile='1'")
        Post("ExecuteUserRequest", "SqlStr", "INSERT INTO credit (user_uid,credit) VALUES ('" & Tag & "',40)")
        ' The expected text carries the credit 40 and a 1 matching the single row set to Yes.
        Assert.Equal(Tag & ",Yes,Yes,40,1,Success", Post("GetUser", "ServerProperties", Db, "SqlStr", "SELECT User,Mobile,Network,Status FROM userrequest WHERE User='" & Tag & "' AND Status='Yes'", "MyType", "3"))
    End Sub
End Class
