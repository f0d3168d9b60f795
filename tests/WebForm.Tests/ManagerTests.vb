Imports System.Net.Http
Imports Xunit

''' <summary>
''' The back office's log-on, own password change, menu and application screens (Account and Home
''' controllers of 002_WebFormManager), used over HTTP as an operator would.
''' </summary>
Public Class ManagerTests
    ''' <summary>
    ''' Every operator made by NewOperator stores the hash of this password, so LogOn(id, Pw) is the
    ''' right-password case in every test.
    ''' </summary>
    Private Const Pw As String = "Passw0rd"

    ''' <summary>Inserts an operator with the password Pw and the given roles; returns its new ID.</summary>
    Private Shared Function NewOperator(roles As String(), Optional initial As Boolean = False, Optional locked As Boolean = False,
                                        Optional disabled As Boolean = False, Optional changedDaysAgo As Integer = 0) As String
        ' "t" plus nine hex digits of a new GUID gives a ten-character ID, so each call gets a
        ' fresh operator and tests sharing the database do not reuse one another's rows.
        Dim id = "t" & Guid.NewGuid().ToString("N").Substring(0, 9)
        ' PostgreSQL stores base64 of SHA-256 over the UTF-8 password, so the site must hash the
        ' same way for LogOn to succeed. LAST_PASSWORD_CHANGE is now minus changedDaysAgo days, so
        ' the default 0 gives a fresh password and 91 an expired one. $1 to $6 bind id, Pw,
        ' initial, changedDaysAgo, locked and disabled in that order.
        Db.Scalar("INSERT INTO ""dbo"".""MstUser"" (""OPERATOR_ID"", ""OPERATOR_NAME"", ""ENCRYPTED_PASSWORD"", ""INITIAL_PASSWORD"", " &
                  """LAST_PASSWORD_CHANGE"", ""LOCK"", ""DISABLED"") VALUES ($1, 'テスト', encode(sha256(convert_to($2, 'UTF8')), 'base64'), " &
                  "$3, localtimestamp - make_interval(days => $4), $5, $6)", id, Pw, initial, changedDaysAgo, locked, disabled)
        ' Roles are matched by ROLE_NAME against the array. A name not in MstRole adds no row, and
        ' an empty array leaves the operator with no roles.
        Db.Scalar("INSERT INTO ""dbo"".""MapRole"" SELECT $1, ""ROLE_ID"" FROM ""dbo"".""MstRole"" WHERE ""ROLE_NAME"" = ANY($2)", id, roles)
        Return id
    End Function

    ''' <summary>
    ''' The refusal test gives locked, disabled and expired operators every role, so a refusal can
    ''' come only from the state under test.
    ''' </summary>
    Private Shared ReadOnly AllRoles As String() = {"Read", "Write", "CSV Download", "User Manager"}

    ''' <summary>Inserts an application (status 1 受付) and returns its number.</summary>
    Private Shared Function NewApplication(sei As String, email As String, requestDate As DateTime) As Integer
        ' Only SEI_KANJI, E_MAIL and REQUEST_DATE vary, and STATUS is 1. The fixed columns let the
        ' CSV test spell out a whole expected row, and RETURNING yields the new SEQ_ID that the
        ' screens link to.
        Return CInt(Db.Scalar("INSERT INTO ""dbo"".""RequestData"" (""SEI_KANJI"", ""MEI_KANJI"", ""SEI_KANA"", ""MEI_KANA"", ""BIRTH_DATE"", " &
            """GENDER"", ""GENDER_TEXT"", ""ZIP1"", ""ZIP2"", ""ADDRESS1"", ""ADDRESS2"", ""ADDRESS3"", ""ADDRESS4"", ""TEL1"", ""TEL2"", ""TEL3"", " &
            """M_TEL1"", ""M_TEL2"", ""M_TEL3"", ""E_MAIL"", ""OCCUPATION"", ""OCCUPATION_TEXT"", ""IP_ADDRESS"", ""SESSION_ID"", ""REQUEST_DATE"", " &
            """STATUS"", ""STATUS_TEXT"") VALUES ($1, '太郎', 'ヤマダ', 'タロウ', '19800102', 1, '男性', '100', '0001', '東京都', '千代田区', " &
            "'千代田1-1', '', '03', '1234', '5678', '090', '1111', '2222', $2, 1, '会社員', '127.0.0.1', 'sid', $3, 1, '受付') RETURNING ""SEQ_ID""",
            sei, email, requestDate))
    End Function

    ''' <summary>
    ''' Ten hex digits of a new GUID make e-mails, surnames and comments that only the current
    ''' test's rows contain, so searches ignore rows left by other tests.
    ''' </summary>
    Private Shared Function Unique() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>
    ''' The returned Site is already on /Home with a live session for a new operator holding exactly
    ''' these roles.
    ''' </summary>
    Private Shared Function LoggedOn(roles As String()) As Site
        Dim web = Site.Manager()
        web.LogOn(NewOperator(roles), Pw)
        Assert.Equal("/Home", web.Url)
        Return web
    End Function

    ''' <summary>
    ''' Every form field is sent empty with the search button unless overridden. fields alternates
    ''' names and values, so an odd count fails on fields(i + 1), and overriding "button" turns the
    ''' same search into a page move.
    ''' </summary>
    Private Shared Function Search(web As Site, ParamArray fields() As String) As String
        Dim values As New Dictionary(Of String, String) From {{"seq_id", ""}, {"kanji_sei", ""}, {"kanji_mei", ""}, {"kana_sei", ""},
            {"kana_mei", ""}, {"zip", ""}, {"email", ""}, {"from_date", ""}, {"to_date", ""}, {"button", "検索"}}
        For i = 0 To fields.Length - 1 Step 2
            values(fields(i)) = fields(i + 1)
        Next
        ' SelectMany flattens the dictionary back into alternating name, value order for Post.
        Return web.Post("/Home/List", values.SelectMany(Function(kv) {kv.Key, kv.Value}).ToArray())
    End Function

    ''' <summary>
    ''' "2001/02/03" becomes FromYear 2001, FromMonth 02, FromDay 03, plus the same three for To.
    ''' The parts are not checked, so "----" or day 30 of February reach the server as typed.
    ''' </summary>
    Private Shared Function DownloadFields(from As String, [to] As String) As String()
        Dim f = from.Split("/"c), t = [to].Split("/"c)
        Return {"FromYear", f(0), "FromMonth", f(1), "FromDay", f(2), "ToYear", t(0), "ToMonth", t(1), "ToDay", t(2)}
    End Function

    ''' <summary>
    ''' count(*) comes back as a PostgreSQL bigint, so CLng lets the asserts compare against Long
    ''' literals such as 1L.
    ''' </summary>
    Private Shared Function Count(sql As String, ParamArray values() As Object) As Long
        Return CLng(Db.Scalar(sql, values))
    End Function

    ' ---- one test a job ----------------------------------------------------------------------

    <Fact>
    Public Sub LogOnLeadsToTheMenuAndIsLogged()
        Dim web = Site.Manager(), id = NewOperator({"Read"})
        web.LogOn(id, Pw)
        Assert.Equal("/Home", web.Url)
        ' Exactly one successful LoginLog row may exist for this fresh operator, and
        ' LAST_LOGIN_DATE must have been set.
        Assert.Equal(1L, Count("SELECT count(*) FROM ""dbo"".""LoginLog"" WHERE ""OPERATOR_ID"" = $1 AND ""LOGIN_SUCCESSFUL""", id))
        Assert.NotNull(Db.Scalar("SELECT ""LAST_LOGIN_DATE"" FROM ""dbo"".""MstUser"" WHERE ""OPERATOR_ID"" = $1", id))
    End Sub

    <Fact>
    Public Sub LogOffEndsTheSession()
        Dim web = LoggedOn({"Read"})
        ' LogOff ends on /Home, and only the following List request, sent to Maintenance, proves
        ' the session is gone.
        web.Get("/Account/LogOff")
        Assert.Equal("/Home", web.Url)
        web.Get("/Home/List")
        Assert.Equal("/Home/Maintenance", web.Url)
    End Sub

    <Fact>
    Public Sub OperatorChangesOwnPassword()
        Dim web = Site.Manager(), id = NewOperator({"Read"}, initial:=True)
        ' The operator was made with initial:=True, so the log-on page itself reports the initial
        ' password.
        Assert.Contains("初期化されたパスワードです", web.LogOn(id, Pw))
        ' The change takes two posts: the confirm button shows the ID on the confirm page, and
        ' save commits before the message box leads back to LogOn.
        Dim page = web.Post("/Account/PasswordChange", "operator_id", id, "old_password", Pw, "new_password", "NewPass9",
                             "new_password2", "NewPass9", "button", "確認")
        Assert.Equal("/Account/PasswordChangeConfirm", web.Url)
        Assert.Contains(id, page)
        page = web.Post("/Account/PasswordChangeConfirm", "button", "保存")
        Assert.Equal("/Account/MessageBox", web.Url)
        Assert.Contains("パスワード変更完了", page)
        web.Post("/Account/MessageBox", "button", "OK")
        Assert.Equal("/Account/LogOn", web.Url)
        ' Logging on with the new password shows the saved hash replaced the old one.
        web.LogOn(id, "NewPass9")
        Assert.Equal("/Home", web.Url)
    End Sub

    <Fact>
    Public Sub MenuLinksTheScreens()
        ' No one is logged on, so the menu links and the About page are expected without a
        ' session.
        Dim page = Site.Manager().Get("/Home/Index")
        For Each link In {"/Home/List", "/Home/Download", "/User/UserManager", "/Log/LogMain", "/Account/PasswordChange", "/Account/LogOff"}
            Assert.Contains("href=""" & link & """", page)
        Next
        Assert.Contains("このシステムについて", Site.Manager().Get("/Home/About"))
    End Sub

    <Fact>
    Public Sub ListFindsAnApplication()
        Dim email = Unique() & "@example.com", seq = NewApplication("検索", email, DateTime.Now)
        Dim page = Search(LoggedOn({"Read"}), "email", email)
        ' The unique e-mail narrows the search to this one application, which must be linked by
        ' its SEQ_ID.
        Assert.Contains("href=""/Home/Detail/" & seq & """", page)
        Assert.Contains(email, page)
    End Sub

    <Fact>
    Public Sub DetailShowsTheApplicationAndGoesBack()
        Dim email = Unique() & "@example.com", seq = NewApplication("詳細", email, DateTime.Now)
        Dim web = LoggedOn({"Read"})
        Dim page = web.Get("/Home/Detail/" & seq)
        ' The detail shows SEI_KANJI and the fixed MEI_KANJI joined by a space.
        Assert.Contains("詳細 太郎", page)
        Assert.Contains(email, page)
        Assert.Contains("value=""ステータス更新""", page)
        web.Post("/Home/Detail/" & seq, "button", "戻る")
        Assert.Equal("/Home/List", web.Url)
    End Sub

    <Fact>
    Public Sub WriterUpdatesTheStatusWithAComment()
        ' The comment is unique, so finding it on the detail page afterwards shows this update
        ' stored it.
        Dim seq = NewApplication("更新", Unique() & "@example.com", DateTime.Now), comment = "確認済み" & Unique()
        Dim web = LoggedOn({"Read", "Write"})
        web.Get("/Home/Detail/" & seq)
        web.Post("/Home/Detail/" & seq, "button", "ステータス更新")
        Assert.Equal("/Home/StatusUpdate", web.Url)
        Dim page = web.Post("/Home/StatusUpdate", "status", "2", "comment", comment, "button", "確認")
        Assert.Equal("/Home/StatusUpdateConfirm", web.Url)
        Assert.Contains("処理中", page)
        page = web.Post("/Home/StatusUpdateConfirm", "button", "保存")
        Assert.Equal("/Home/MessageBox", web.Url)
        Assert.Contains("ステータス更新完了", page)
        web.Post("/Home/MessageBox", "button", "OK")
        Assert.Equal("/Home/List", web.Url)
        ' STATUS is read straight from the table, so the update must be saved and not only shown.
        Assert.Equal(2, CInt(Db.Scalar("SELECT ""STATUS"" FROM ""dbo"".""RequestData"" WHERE ""SEQ_ID"" = $1", seq)))
        page = web.Get("/Home/Detail/" & seq)
        Assert.Contains(comment, page)
        Assert.Contains("処理中", page)
    End Sub

    <Fact>
    Public Sub DownloadGivesTheCsvAndIsLogged()
        ' A 10:00 request on 2001-02-03 must fall inside the one-day range 2001/02/03 to
        ' 2001/02/03, so the range covers the whole day.
        Dim email = Unique() & "@example.com", seq = NewApplication("出力", email, New DateTime(2001, 2, 3, 10, 0, 0))
        Dim web = Site.Manager(), id = NewOperator({"CSV Download"})
        web.LogOn(id, Pw)
        Assert.Contains("FromYear", web.Get("/Home/Download"))
        Dim pairs = DownloadFields("2001/02/03", "2001/02/03")
        Dim form = Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) New KeyValuePair(Of String, String)(pairs(2 * i), pairs(2 * i + 1)))
        ' The download is posted through the raw HttpClient rather than web.Post, so the test can
        ' read the status code and the Content-Disposition header.
        Dim response = web.Client.PostAsync("/Home/Download", New FormUrlEncodedContent(form)).Result
        Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
        ' The file name carries both dates as yyyyMMdd, and the same name must be recorded in
        ' DownloadLog for this operator.
        Assert.Contains("WebForm_20010203_20010203.csv", response.Content.Headers.GetValues("Content-Disposition").First())
        Assert.Contains(seq & ",出力,太郎,", response.Content.ReadAsStringAsync().Result)
        Assert.Equal(1L, Count("SELECT count(*) FROM ""dbo"".""DownloadLog"" WHERE ""OPERATOR_ID"" = $1 AND ""DOWNLOAD_FILENAME"" = $2", id,
                               "WebForm_20010203_20010203.csv"))
    End Sub

    <Fact>
    Public Sub MaintenanceEndsTheSessionAndLinksToLogOn()
        Dim web = LoggedOn({"Read"})
        ' Opening Maintenance while logged on ends the session, so the next protected request is
        ' sent back there.
        Assert.Contains("href=""/Account/LogOn""", web.Get("/Home/Maintenance"))
        web.Get("/Home/List")
        Assert.Equal("/Home/Maintenance", web.Url)
    End Sub

    ' ---- the rules the jobs rest on ----------------------------------------------------------

    <Fact>
    Public Sub LogOnRefusesWithTheRightMessage()
        Dim web = Site.Manager()
        ' A single space counts as no operator ID, and both missing-field messages must appear on
        ' the same page.
        Dim page = web.LogOn(" ", "")
        Assert.Contains("オペレータIDを入力してください", page)
        Assert.Contains("パスワードを入力してください", page)
        Dim unknown = "u" & Unique().Substring(0, 9)
        ' An unknown ID is still logged as a failed attempt under the ID as typed.
        Assert.Contains("ログインに失敗しました", web.LogOn(unknown, Pw))
        Assert.Equal(1L, Count("SELECT count(*) FROM ""dbo"".""LoginLog"" WHERE ""OPERATOR_ID"" = $1 AND NOT ""LOGIN_SUCCESSFUL""", unknown))
        Dim locked = NewOperator(AllRoles, locked:=True)
        Assert.Contains("オペレータ(" & locked & ")はロックされています", web.LogOn(locked, Pw))
        Dim disabled = NewOperator(AllRoles, disabled:=True)
        Assert.Contains("オペレータ(" & disabled & ")は無効化されています", web.LogOn(disabled, Pw))
        ' A password changed 91 days ago must count as expired. The exact limit is not pinned by
        ' this test.
        Assert.Contains("パスワードの有効期限が過ぎています", web.LogOn(NewOperator(AllRoles, changedDaysAgo:=91), Pw))
        ' Every refusal leaves the browser on LogOn without a session, so List still ends on
        ' Maintenance.
        Assert.Equal("/Account/LogOn", web.Url)
        web.Get("/Home/List")
        Assert.Equal("/Home/Maintenance", web.Url)
    End Sub

    <Fact>
    Public Sub FifthFailureLocksAndSuccessResetsTheCount()
        Dim web = Site.Manager(), id = NewOperator({"Read"})
        ' Concatenation renders the boolean as true or false, giving strings such as "4,false".
        Dim sql = "SELECT ""FAILED_COUNT"" || ',' || ""LOCK"" FROM ""dbo"".""MstUser"" WHERE ""OPERATOR_ID"" = $1"
        ' Four wrong passwords only count up, and one success resets the count to 0. Five in a row
        ' then lock the operator, after which even the right password is refused.
        For i = 1 To 4
            web.LogOn(id, "Wrong1")
        Next
        Assert.Equal("4,false", CStr(Db.Scalar(sql, id)))
        web.LogOn(id, Pw)
        Assert.Equal("/Home", web.Url)
        Assert.Equal("0,false", CStr(Db.Scalar(sql, id)))
        For i = 1 To 5
            web.LogOn(id, "Wrong1")
        Next
        Assert.Equal("5,true", CStr(Db.Scalar(sql, id)))
        Assert.Contains("ロックされています", web.LogOn(id, Pw))
    End Sub

    <Fact>
    Public Sub PasswordChangeChecksItsFields()
        Dim web = Site.Manager(), id = NewOperator({"Read"})
        ' post fills all four fields and presses the confirm button, returning the re-shown page.
        Dim post = Function(op As String, old As String, pw1 As String, pw2 As String) web.Post("/Account/PasswordChange",
            "operator_id", op, "old_password", old, "new_password", pw1, "new_password2", pw2, "button", "確認")
        Dim page = post("", "", "", "")
        Assert.Contains("オペレータIDは必須項目です", page)
        Assert.Contains("新パスワードは必須項目です", page)
        Assert.Contains("旧パスワードは必須項目です", post(id, "", "NewPass9", "NewPass9"))
        ' One post carries three faults at once: all three messages must appear together, and the
        ' operator ID field must be refilled.
        page = post(id, "Wrong1", "newpass9", "other")
        Assert.Contains("オペレータIDまたは旧パスワードが間違っています", page)
        Assert.Contains("新パスワードは半角英数字6文字-20文字で入力してください", page)
        Assert.Contains("新パスワードと新パスワード(確認)が異なっています", page)
        Assert.Contains("value=""" & id & """", page)
        Assert.Equal("/Account/PasswordChange", web.Url)
        ' The confirm page cannot be opened directly, so the browser is sent back to the change
        ' screen.
        web.Get("/Account/PasswordChangeConfirm")
        Assert.Equal("/Account/PasswordChange", web.Url)
        ' The back button returns to LogOn even with the password fields missing.
        web.Post("/Account/PasswordChange", "operator_id", id, "button", "戻る")
        Assert.Equal("/Account/LogOn", web.Url)
    End Sub

    <Fact>
    Public Sub ListChecksTheSearchFields()
        Dim web = LoggedOn({"Write"})
        Assert.Contains("検索項目を入力してください", Search(web))
        ' A non-numeric number, a hyphenated zip, a month of 13 and a missing to_date each raise
        ' their own message, and the entered zip is shown back.
        Dim page = Search(web, "seq_id", "a1", "zip", "100-0001", "from_date", "2020/13/01")
        Assert.Contains("申込番号は数字で入力してください", page)
        Assert.Contains("郵便番号は数字７桁で入力してください", page)
        Assert.Contains("開始日付と終了日付は両方とも入力してください", page)
        Assert.Contains("開始日付は有効な日付(YYYY/MM/DD)で入力してください", page)
        Assert.Contains("value=""100-0001""", page)
        ' With both dates given, the "both" message must not appear, only the bad end date, and no
        ' rows are listed.
        page = Search(web, "from_date", "2020/01/01", "to_date", "x")
        Assert.Contains("終了日付は有効な日付(YYYY/MM/DD)で入力してください", page)
        Assert.DoesNotContain("両方とも", page)
        Assert.DoesNotContain("/Home/Detail/", page)
    End Sub

    <Fact>
    Public Sub ListPagesByTenWithTheSameSearch()
        ' Eleven applications under one unique surname give a first page of 10 rows and a second
        ' page of 1.
        Dim sei = "頁" & Unique()
        For i = 1 To 11
            NewApplication(sei, Unique() & "@example.com", DateTime.Now)
        Next
        Dim web = LoggedOn({"Read"})
        ' Detail links are counted by how much the page shrinks when every link prefix is removed,
        ' divided by the prefix length. For example, 10 links shrink the page by 10 × 19
        ' characters.
        Dim rows = Function(page As String) (page.Length - page.Replace("href=""/Home/Detail/", "").Length) \ "href=""/Home/Detail/".Length
        Dim first = Search(web, "kanji_sei", sei)
        Assert.Equal(10, rows(first))
        Assert.Contains("value=""次頁""", first)
        Assert.DoesNotContain("value=""前頁""", first)
        ' Paging reuses the list form: the same search with the next-page button shows the rest,
        ' and the previous-page button goes back.
        Dim second = Search(web, "kanji_sei", sei, "button", "次頁")
        Assert.Equal(1, rows(second))
        Assert.Contains("value=""前頁""", second)
        Assert.DoesNotContain("value=""次頁""", second)
        Assert.Equal(10, rows(Search(web, "kanji_sei", sei, "button", "前頁")))
        ' A fresh search after moving to page 2 starts again at page 1.
        Search(web, "kanji_sei", sei, "button", "次頁")
        Assert.Equal(10, rows(Search(web, "kanji_sei", sei)))
    End Sub

    <Fact>
    Public Sub ScreensNeedTheirRoles()
        Dim seq = NewApplication("権限", Unique() & "@example.com", DateTime.Now)
        ' Read alone cannot open the status update, Read plus Write cannot download, and CSV
        ' Download alone cannot open Detail. Each refusal lands on Maintenance.
        Dim reader = LoggedOn({"Read"})
        Assert.Contains("権限 太郎", reader.Get("/Home/Detail/" & seq))
        reader.Post("/Home/Detail/" & seq, "button", "ステータス更新")
        Assert.Equal("/Home/Maintenance", reader.Url)
        Dim writer = LoggedOn({"Read", "Write"})
        writer.Post("/Home/Download", DownloadFields("2001/01/01", "2001/01/01"))
        Assert.Equal("/Home/Maintenance", writer.Url)
        Dim csvOnly = LoggedOn({"CSV Download"})
        csvOnly.Get("/Home/Detail/" & seq)
        Assert.Equal("/Home/Maintenance", csvOnly.Url)
    End Sub

    <Fact>
    Public Sub StatusUpdateKeepsItsPageOrderAndChecksTheComment()
        Dim seq = NewApplication("順序", Unique() & "@example.com", DateTime.Now)
        Dim web = LoggedOn({"Write"})
        ' StatusUpdate without passing Detail first is refused, and so is Confirm without passing
        ' StatusUpdate. Each refusal ends the session, hence a fresh log-on before every step.
        web.Get("/Home/StatusUpdate")
        Assert.Equal("/Home/Maintenance", web.Url)
        web = LoggedOn({"Write"})
        web.Get("/Home/Detail/" & seq)
        web.Post("/Home/Detail/" & seq, "button", "ステータス更新")
        web.Get("/Home/StatusUpdateConfirm")
        Assert.Equal("/Home/Maintenance", web.Url)
        web = LoggedOn({"Write"})
        web.Get("/Home/Detail/" & seq)
        web.Post("/Home/Detail/" & seq, "button", "ステータス更新")
        Assert.Contains("コメントは必須です", web.Post("/Home/StatusUpdate", "status", "3", "comment", "", "button", "確認"))
        ' 257 characters is one more than the limit the message names.
        Assert.Contains("コメントは２５６文字までです", web.Post("/Home/StatusUpdate", "status", "3", "comment", New String("あ"c, 257), "button", "確認"))
        ' A refused comment keeps status 3 selected in the re-shown form.
        Dim page = web.Post("/Home/StatusUpdate", "status", "3", "comment", "㈱テスト", "button", "確認")
        Assert.Contains("コメントに機種依存文字は使えません", page)
        Assert.Contains("<option selected=""selected"" value=""3"">完了</option>", page)
        web.Post("/Home/StatusUpdate", "status", "3", "comment", "保留", "button", "確認")
        Assert.Equal("/Home/StatusUpdateConfirm", web.Url)
        ' Back from Confirm keeps the comment in the textarea, and back from StatusUpdate returns
        ' to this application's Detail.
        Assert.Contains("保留</textarea>", web.Post("/Home/StatusUpdateConfirm", "button", "戻る"))
        Assert.Equal("/Home/StatusUpdate", web.Url)
        web.Post("/Home/StatusUpdate", "button", "戻る")
        Assert.Equal("/Home/Detail/" & seq, web.Url)
        ' No save was pressed, so STATUS stays 1 and no StatusHistory row exists.
        Assert.Equal(1, CInt(Db.Scalar("SELECT ""STATUS"" FROM ""dbo"".""RequestData"" WHERE ""SEQ_ID"" = $1", seq)))
        Assert.Equal(0L, Count("SELECT count(*) FROM ""dbo"".""StatusHistory"" WHERE ""SEQ_ID"" = $1", seq))
    End Sub

    <Fact>
    Public Sub CsvHoldsOneRowAnApplicationAndChecksTheDates()
        ' A 23:59:58 request on the end day must still be included.
        Dim email = Unique() & "@example.com", seq = NewApplication("行", email, New DateTime(2002, 3, 4, 23, 59, 58))
        Dim web = LoggedOn({"CSV Download"})
        Dim csv = web.Post("/Home/Download", DownloadFields("2002/03/04", "2002/03/04"))
        Dim row = csv.Split({vbCrLf}, StringSplitOptions.None).Single(Function(l) l.Contains(email))
        ' The row has SEQ_ID, the names, the birth date as yyyy/MM/dd, the zip and phone parts
        ' joined by hyphens, an empty ADDRESS4 and the request time to the second.
        Assert.Equal(seq & ",行,太郎,ヤマダ,タロウ,1980/01/02,男性,100-0001,東京都,千代田区,千代田1-1,,03-1234-5678,090-1111-2222," &
                     email & ",会社員,2002/03/04 23:59:58", row)
        ' No application falls on this date in 1990, so the whole body is "No Data".
        Assert.Equal("No Data", web.Post("/Home/Download", DownloadFields("1990/01/01", "1990/01/01")))
        ' "----" stands for an unselected date, and 2021/02/30 does not exist. Both get messages,
        ' and the year 2021 stays selected in the re-shown form.
        Dim page = web.Post("/Home/Download", DownloadFields("----/--/--", "2021/02/30"))
        Assert.Contains("日付を選択してください", page)
        Assert.Contains("開始日付が有効ではありません", page)
        Assert.Contains("終了日付が有効ではありません", page)
        Assert.Contains("<option selected=""selected"" value=""2021"">2021</option>", page)
    End Sub
End Class
