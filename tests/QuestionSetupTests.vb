''' <summary>
''' The question setup page, through the site that run.sh serves and its MariaDB database. Each test
''' puts its own rows into the tables first; xunit runs the tests of one class one at a time.
''' </summary>
Public Class QuestionSetupTests

    ''' <summary>
    ''' The path is relative to Client's BaseAddress, and PostBack always posts here, whatever page
    ''' it is given.
    ''' </summary>
    Const PageUrl As String = "Questions/question_setup.aspx"
    ''' <summary>
    ''' The tests look for this alert script in the page after a switch or a delete succeeds.
    ''' </summary>
    Const Saved As String = "alert('บันทึกข้อมูลเรียบร้อยแล้ว')"
    ''' <summary>
    ''' This alert script is expected when a question's row has been removed from the table but is
    ''' still in the posted page's state.
    ''' </summary>
    Const Failed As String = "alert('เกิดข้อผิดพลาดในการบันทึกข้อมูล')"
    ''' <summary>
    ''' SwitchKeepsAtMostFiveActive expects this text when a sixth question is switched on while
    ''' five are active.
    ''' </summary>
    Const FiveAtMost As String = "อนุญาตใช้งานได้ไม่เกิน 5 คำถาม"
    ''' <summary>
    ''' The connection string comes from the site's Web.config, four folders above the test output
    ''' folder, and is the attribute of the first add element under connectionStrings.
    ''' </summary>
    Shared ReadOnly ConnectionString As String = XElement.Load(AppContext.BaseDirectory & "../../../../src/Web.config").<connectionStrings>.<add>.@connectionString
    ''' <summary>
    ''' xunit builds a new instance per test, so each test gets its own client. The client keeps
    ''' cookies, which holds one session from SignIn onward, and it follows redirects.
    ''' </summary>
    ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    ''' <summary>
    ''' This runs before every test: it empties the questions and sets the five types to IDs 1 to 5.
    ''' </summary>
    Public Sub New()
        Exec("DELETE FROM QuestionDefineData")
        Exec("DELETE FROM Uddtype")
        Exec("INSERT INTO Uddtype VALUES (1, @p0), (2, @p1), (3, @p2), (4, @p3), (5, @p4)", "Text", "Number", "Choice", "Multi", "Date")
    End Sub

    Function Exec(ByVal sql As String, ParamArray values() As Object) As Object
        Using cnn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(sql, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cnn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Function AddQuestion(ByVal name As String, ByVal type As Integer, ByVal activated As Integer, ByVal ordering As Integer) As Integer
        ' The scalar comes from the second statement, so the new QDDID is returned.
        Return CInt(Exec("INSERT INTO QuestionDefineData (QDDName, QddTypeID, Activated, QDDOrdering) VALUES (@p0, @p1, @p2, @p3); SELECT LAST_INSERT_ID()", name, type, activated, ordering))
    End Function

    Function Flag(ByVal column As String, ByVal id As Integer) As Integer
        ' column goes into the SQL text as it stands, so only fixed column names are passed here.
        Return CInt(Exec("SELECT " & column & " FROM QuestionDefineData WHERE QDDID=@p0", id))
    End Function

    Function GetPage(ByVal url As String) As HttpResponseMessage
        Return Client.GetAsync(url).Result
    End Function

    ''' <summary>Signs in through the stand-in, which opens the page.</summary>
    Function SignIn() As String
        ' The stub stores StaffID 7 and redirects, so the returned string is the page's first
        ' render.
        Return Client.GetStringAsync("Logout.aspx?StaffID=7").Result
    End Function

    ''' <summary>Posts the page back as a click on target would, with the page's hidden fields.</summary>
    Function PostBack(ByVal page As String, ByVal target As String, Optional ByVal argument As String = "") As String
        ' Only hidden inputs written with name, id and value in that order are carried over, and
        ' each value is HTML-decoded before the form encodes it again. Two inputs with the same
        ' name would make ToDictionary throw.
        Dim form = Regex.Matches(page, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        form("__EVENTTARGET") = target
        form("__EVENTARGUMENT") = argument
        Return Client.PostAsync(PageUrl, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Function Button(ByVal row As Integer, ByVal name As String) As String
        ' The index counts rows on the current grid page, for example 0 gives
        ' "Result$ctl02$lnkActive" and 5 gives "Result$ctl07$lnkActive".
        Return String.Format("Result$ctl{0:00}${1}", row + 2, name)
    End Function

    <Fact>
    Public Sub VisitorWithoutStaffIdIsSentToLogout()
        Assert.Equal("/Logout.aspx", GetPage(PageUrl).RequestMessage.RequestUri.AbsolutePath)
        ' The stub stores "0" and redirects to the page, yet the request ends at Logout, so the
        ' page treats 0 as not signed in.
        Assert.Equal("/Logout.aspx", GetPage("Logout.aspx?StaffID=0").RequestMessage.RequestUri.AbsolutePath)
        Assert.Contains("id=""Result""", SignIn())
    End Sub

    <Fact>
    Public Sub ListsQuestionsInOrderWithStatusTypeLinksAndPrompts()
        Exec("UPDATE Uddtype SET UDDTypeName=@p0 WHERE UddtypeID=1", "Text <1>")
        ' The first name holds markup and quotes to check encoding. The deleted row has ordering
        ' 0, so it would come first if it were shown.
        Dim ids As Integer() = {AddQuestion("Q <b>""x""'s", 1, 1, 1), AddQuestion("Second", 2, 0, 2), AddQuestion("Third", 3, 1, 3), AddQuestion("Fourth", 4, 0, 4), AddQuestion("Fifth", 5, 1, 5)}
        Exec("UPDATE QuestionDefineData SET Deleted=1 WHERE QDDID=@p0", AddQuestion("Gone", 1, 1, 0))
        Dim page As String = SignIn()
        Dim rows = Regex.Matches(page, "<tr OnClick=""javascript:SelectRow\(this, (\d)\);"">(.*?)</tr>", RegexOptions.Singleline)
        Assert.Equal({"0", "1", "2", "3", "4"}, rows.Select(Function(m) m.Groups(1).Value))
        Assert.DoesNotContain("Gone", page)
        Dim row = rows.Select(Function(m) m.Groups(2).Value).ToArray()
        ' In the cell the name is HTML-encoded. Inside the confirm prompts it is
        ' JavaScript-escaped and then attribute-encoded.
        Assert.Contains("<td>Q &lt;b&gt;&quot;x&quot;&#39;s</td>", row(0))
        Assert.Contains("confirm(&#39;คุณต้องการลบคำถาม  : Q \u003cb\u003e\u0022x\u0022\u0027s ใช้หรือไม่&#39;)", row(0))
        Assert.Contains("confirm(&#39;คุณต้องการอนุญาตใช้งานคำถาม : Q \u003cb\u003e\u0022x\u0022\u0027s ใช้หรือไม่&#39;)", row(0))
        Assert.Contains("_UDDTypeName_0"">Text &lt;1&gt;</span>", row(0))
        Assert.Contains("_UDDTypeName_1"">Number</span>", row(1))
        Assert.Contains("_UDDTypeName_4"">Date</span>", row(4))
        Assert.Contains("Question_Option.aspx?QDDID=" & ids(2) & "',", row(2))
        Assert.Contains("Question_Option.aspx?QDDID=" & ids(3) & "',", row(3))
        ' Only the rows of types 3 and 4 get an option link.
        Assert.DoesNotContain("Question_Option", row(0) & row(1) & row(4))
        For i As Integer = 0 To 4
            Assert.Contains("Question_Shoplink.aspx?QDDID=" & ids(i) & "',", row(i))
            ' Rows 0, 2 and 4 were added with Activated 1.
            Assert.Contains(If(i Mod 2 = 0, "checkbl.gif", "crossbl.gif"), row(i))
        Next
    End Sub

    <Fact>
    Public Sub EmptyListShowsNoResultFound()
        ' A deleted question is not counted, so the grid is empty.
        Exec("UPDATE QuestionDefineData SET Deleted=1 WHERE QDDID=@p0", AddQuestion("Gone", 1, 0, 1))
        Assert.Contains("<td align=""center"" colspan=""5"" style=""color:Red;"">NO RESULT FOUND!</td>", SignIn())
    End Sub

    <Fact>
    Public Sub DeleteByLinkMarksTheQuestionDeleted()
        Dim kept As Integer = AddQuestion("Kept", 1, 0, 1), gone As Integer = AddQuestion("Gone", 1, 0, 2)
        SignIn()
        Dim page As String = GetPage(PageUrl & "?QDDID=" & gone & "&action=deleted").Content.ReadAsStringAsync().Result
        Assert.Equal(1, Flag("Deleted", gone))
        Assert.DoesNotContain("<td>Gone</td>", page)
        Assert.Contains("<td>Kept</td>", page)
        ' With an action other than deleted, the row stays as it is.
        GetPage(PageUrl & "?QDDID=" & kept & "&action=view")
        Assert.Equal(0, Flag("Deleted", kept))
        ' A non-numeric QDDID still renders the list.
        Assert.Contains("<td>Kept</td>", GetPage(PageUrl & "?QDDID=abc&action=deleted").Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub SwitchKeepsAtMostFiveActive()
        Dim active As Integer() = Enumerable.Range(1, 5).Select(Function(i) AddQuestion("On " & i, 1, 1, i)).ToArray()
        Dim off As Integer = AddQuestion("Off", 1, 0, 6)
        ' Row 5 is "Off", with ordering 6, and switching it on while five are active is refused.
        Dim page As String = PostBack(SignIn(), Button(5, "lnkActive"))
        Assert.Contains(FiveAtMost, page)
        Assert.Equal(0, Flag("Activated", off))
        ' Switching off row 0 frees a slot, so the next switch of row 5 succeeds.
        page = PostBack(page, Button(0, "lnkActive"))
        Assert.Contains(Saved, page)
        Assert.Equal(0, Flag("Activated", active(0)))
        page = PostBack(page, Button(5, "lnkActive"))
        Assert.Contains(Saved, page)
        Assert.Equal(1, Flag("Activated", off))
        ' The row is gone from the table but still in the page state, so the switch fails.
        Exec("DELETE FROM QuestionDefineData WHERE QDDID=@p0", off)
        Assert.Contains(Failed, PostBack(page, Button(5, "lnkActive")))
    End Sub

    <Fact>
    Public Sub DeleteFromTheGrid()
        Dim gone As Integer = AddQuestion("Gone", 1, 0, 1), kept As Integer = AddQuestion("Kept", 1, 0, 2)
        Dim page As String = PostBack(SignIn(), Button(0, "lnkDelete"))
        Assert.Contains(Saved, page)
        Assert.Equal(1, Flag("Deleted", gone))
        Assert.Equal(0, Flag("Deleted", kept))
        Assert.DoesNotContain("<td>Gone</td>", page)
    End Sub

    <Fact>
    Public Sub PagingShowsTheNextPageAndItsButtonsActOnItsRows()
        Dim ids As Integer() = Enumerable.Range(1, 12).Select(Function(i) AddQuestion("Q" & i.ToString("00"), 1, 0, i)).ToArray()
        ' The pager argument opens page 2, which holds Q11 and Q12.
        Dim page As String = PostBack(SignIn(), "Result", "Page$2")
        Assert.Contains("<td>Q11</td>", page)
        Assert.Contains("<td>Q12</td>", page)
        Assert.DoesNotContain("<td>Q01</td>", page)
        ' On page 2, row 1 is Q12, so ids(11) changes and ids(1) does not.
        PostBack(page, Button(1, "lnkActive"))
        Assert.Equal(1, Flag("Activated", ids(11)))
        Assert.Equal(0, Flag("Activated", ids(1)))
    End Sub

End Class
