Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The back office's user management (User/*) and log screens (Log/*).</summary>
Public Class UserAndLogTests
    ''' <summary>
    ''' Role box names in the order Fields posts them. The tests expect a name with a space to
    ''' render under an id with an underscore instead, as CSV_Download shows.
    ''' </summary>
    Private Shared ReadOnly AllRoles As String() = {"Read", "Write", "CSV Download", "User Manager"}
    ''' <summary>
    ''' The exact text shown for a password that breaks the composition rule. The new-user check and
    ''' the password-change check both assert this one string.
    ''' </summary>
    Private Const PasswordRule = "パスワードは半角英数字6文字-20文字で入力してください。また、英大文字、英小文字、数字の3種類の文字を含む必要があります。"

    Private Shared Function NewId() As String
        ' Returns a t plus the first nine hex digits of a fresh GUID, which is ten characters.
        ' Each test gets its own operator, and rows left by earlier runs never collide with it.
        ' Ten is also the longest ID the new-user form accepts; NewUserChecksItsFields shows an
        ' 11-character ID being refused.
        Return "t" & Guid.NewGuid().ToString("N").Substring(0, 9)
    End Function

    Private Shared Function Admin() As Site
        ' A new manager session logged on as admin. The returned Site keeps that session's cookie,
        ' so every later call on it runs as admin.
        Dim s = Site.Manager()
        s.LogOn("admin", "Admin123")
        Return s
    End Function

    ''' <summary>An operator named テスト with password Pass1234 (not initial) and these ROLE_IDs.</summary>
    Private Shared Sub AddOperator(id As String, ParamArray roleIds() As Integer)
        ' Inserts the operator row directly, with the hash computed in SQL as base64 of SHA-256
        ' over the UTF-8 bytes. INITIAL_PASSWORD is false, so only a later password reset can
        ' bring up the initial-password message.
        Db.Scalar("INSERT INTO dbo.""MstUser"" (""OPERATOR_ID"", ""OPERATOR_NAME"", ""ENCRYPTED_PASSWORD"", ""INITIAL_PASSWORD"", ""LAST_PASSWORD_CHANGE"")
                   VALUES ($1, 'テスト', encode(sha256(convert_to('Pass1234', 'UTF8')), 'base64'), false, localtimestamp)", id)
        ' Adds one MapRole row per ID given. With no IDs the operator has no roles.
        For Each r In roleIds
            Db.Scalar("INSERT INTO dbo.""MapRole"" VALUES ($1, $2)", id, r)
        Next
    End Sub

    ''' <summary>The given fields plus every role, disabled and lock box as Html.CheckBox posts them.</summary>
    Private Shared Function Fields(ticked As String(), ParamArray values() As String) As String()
        ' Starts from the caller's name, value pairs, so those fields come first in the post.
        Dim f As New List(Of String)(values)
        For Each name In AllRoles.Concat({"disabled", "lock"})
            ' A ticked box sends name,true before name,false, in the same order as a checkbox
            ' followed by its hidden field. For example, Fields({"Read"}) yields
            ' Read,true,Read,false,Write,false and so on.
            If ticked.Contains(name) Then f.AddRange({name, "true"})
            ' Every name gets its false value whether ticked or not, so an unticked box is still
            ' posted as false rather than left out.
            f.AddRange({name, "false"})
        Next
        Return f.ToArray()
    End Function

    Private Shared Function Roles(id As String) As String
        ' Reads the roles through the database function GetUserRole. The tests compare the result
        ' with comma-joined names such as Read,CSV Download.
        Return CStr(Db.Scalar("SELECT dbo.""GetUserRole""($1)", id))
    End Function

    Private Shared Function Rows(page As String, id As String) As Integer
        ' Counts table cells that hold exactly the ID. The ID goes into the pattern unescaped; the
        ' t-plus-hex IDs from NewId contain no regex metacharacters.
        Return Regex.Matches(page, "<td>" & id & "</td>").Count
    End Function

    <Fact>
    Public Sub NewUserCreatesOperatorWithInitialPasswordAndRoles()
        Dim s = Admin(), id = NewId()
        ' Posting 新規登録 with an empty ID on the user list is the way into the new-user form.
        ' Opening that form directly is refused, as ConfirmAndNewUserPagesNeedTheStepBefore shows.
        Assert.Contains("ユーザ新規登録", s.Post("/User/UserManager", "operator_id", "", "button", "新規登録"))
        ' The ID is padded with spaces to check trimming. The 戻る page and the stored row both
        ' expect the bare ID.
        Dim form = Fields({"Read", "CSV Download"}, "operator_id", " " & id & " ", "operator_name", "新規 太郎",
                          "password", "Abc123", "password2", "Abc123", "button", "確認")
        Dim page = s.Post("/User/NewUser", form)
        Assert.Equal("/User/NewUserConfirm", s.Url)
        ' Roles are listed comma-joined in AllRoles order, and the password is masked rather than
        ' echoed.
        Assert.Contains("ロール: Read,CSV Download", page)
        Assert.Contains("パスワード: **********", page)
        ' 戻る brings the ID, name and roles back to the form.
        page = s.Post("/User/NewUserConfirm", "button", "戻る")
        Assert.Equal("/User/NewUser", s.Url)
        ' The trimmed ID must come back as the field value.
        Assert.Contains($"value=""{id}""", page)
        Assert.Contains("checked=""checked"" id=""CSV_Download""", page)
        Assert.DoesNotContain("checked=""checked"" id=""Write""", page)
        ' The form is posted again after 戻る so that the confirm page has pending values to save.
        s.Post("/User/NewUser", form)
        Assert.Contains("ユーザ登録完了", s.Post("/User/NewUserConfirm", "button", "保存"))
        Assert.Equal("/User/MessageBox", s.Url)
        Assert.Equal("Read,CSV Download", Roles(id))
        ' One query checks three things at once: the hash matches Abc123, the name was stored, and
        ' INITIAL_PASSWORD is true. A missing row returns Nothing and fails the assert.
        Assert.Equal(Of Object)(True, Db.Scalar("SELECT ""INITIAL_PASSWORD"" AND ""OPERATOR_NAME"" = '新規 太郎' FROM dbo.""MstUser""
            WHERE ""OPERATOR_ID"" = $1 AND ""ENCRYPTED_PASSWORD"" = encode(sha256(convert_to('Abc123', 'UTF8')), 'base64')", id))
        ' The message box's OK leads back to the user list; the message is gone afterwards.
        s.Post("/User/MessageBox", "button", "OK")
        Assert.Equal("/User/UserManager", s.Url)
        ' A second GET of MessageBox must no longer carry the completion message.
        Assert.DoesNotContain("ユーザ登録完了", s.Get("/User/MessageBox"))
    End Sub

    <Fact>
    Public Sub UserManagerListsOperatorWithRolesFlagsAndLinks()
        Dim s = Admin(), id = NewId()
        AddOperator(id, 2, 4)
        ' LOCK is set directly in the table. The list row must then end with an empty cell
        ' followed by ロック.
        Db.Scalar("UPDATE dbo.""MstUser"" SET ""LOCK"" = true WHERE ""OPERATOR_ID"" = $1", id)
        ' The padded search ID must still find the operator.
        Dim page = s.Post("/User/UserManager", "operator_id", " " & id & " ", "button", "検索")
        ' \d{{4}} has doubled braces because the pattern is an interpolated string. The date cell
        ' is matched by its shape only.
        Assert.Matches($"<td>{id}</td><td>テスト</td><td>Write,User Manager</td>\s*<td>\d{{4}}/\d\d/\d\d</td><td></td><td>ロック</td>", page)
        Assert.Contains($"href=""/User/EditUser/{id}""", page)
        Assert.Contains($"href=""/User/PasswordChange/{id}""", page)
        Assert.Contains($"value=""{id}""", page)
    End Sub

    <Fact>
    Public Sub UserManagerPagesByTenInIdOrder()
        ' The 8-character prefix plus two digits keeps each ID at ten characters. Searching by the
        ' prefix finds only this test's 11 operators.
        Dim s = Admin(), prefix = NewId().Substring(0, 8)
        ' Operators are inserted from 10 down to 00, so the listing order must come from sorting
        ' by ID. Page one then holds 00 to 09, and page two holds only 10.
        For i = 10 To 0 Step -1
            AddOperator(prefix & i.ToString("00"), 1)
        Next
        Dim page = s.Post("/User/UserManager", "operator_id", prefix, "button", "検索")
        Assert.Equal(10, Regex.Matches(page, "<td>" & prefix).Count)
        Assert.Contains($"<td>{prefix}00</td>", page)
        Assert.DoesNotContain($"<td>{prefix}10</td>", page)
        Assert.Contains("value=""次頁""", page)
        Assert.DoesNotContain("value=""前頁""", page)
        ' The post carries no page number, so the current page must be kept by the session.
        page = s.Post("/User/UserManager", "operator_id", prefix, "button", "次頁")
        Assert.Equal(1, Regex.Matches(page, "<td>" & prefix).Count)
        Assert.Contains($"<td>{prefix}10</td>", page)
        Assert.Contains("value=""前頁""", page)
        Assert.DoesNotContain("value=""次頁""", page)
        page = s.Post("/User/UserManager", "operator_id", prefix, "button", "前頁")
        Assert.Contains($"<td>{prefix}00</td>", page)
        ' A new search starts again on the first page.
        s.Post("/User/UserManager", "operator_id", prefix, "button", "次頁")
        ' The search for prefix & "1" matches only the ID ending in 10. That ID appears only if a
        ' new 検索 resets the list from page two back to page one.
        Assert.Contains($"<td>{prefix}10</td>", s.Post("/User/UserManager", "operator_id", prefix & "1", "button", "検索"))
    End Sub

    <Fact>
    Public Sub EditUserChangesNameRolesAndLock()
        Dim s = Admin(), id = NewId()
        AddOperator(id, 1)
        Dim page = s.Get("/User/EditUser/" & id)
        ' The edit page opens with the stored name and roles, and the lock box unticked.
        Assert.Contains("value=""テスト""", page)
        Assert.Contains("checked=""checked"" id=""Read""", page)
        Assert.DoesNotContain("checked=""checked"" id=""lock""", page)
        ' The name is padded to check trimming. Read is left unticked, so the saved role set must
        ' fully replace the old one.
        Dim form = Fields({"Write", "User Manager", "lock"}, "operator_name", " 編集 花子 ", "button", "確認")
        page = s.Post("/User/EditUser/" & id, form)
        Assert.Equal("/User/EditUserConfirm", s.Url)
        Assert.Contains("オペレータ名: 編集 花子", page)
        Assert.Contains("ロール: Write,User Manager", page)
        Assert.Contains("無効: いいえ", page)
        Assert.Contains("ロック: はい", page)
        ' 戻る shows the pending values, not the stored row.
        page = s.Post("/User/EditUserConfirm", "button", "戻る")
        ' 戻る returns to the edit page for the same ID.
        Assert.Equal("/User/EditUser/" & id, s.Url)
        Assert.Contains("value=""編集 花子""", page)
        Assert.Contains("checked=""checked"" id=""lock""", page)
        Assert.DoesNotContain("checked=""checked"" id=""Read""", page)
        ' Another operator's edit page shows that operator's stored values, not the pending ones.
        Dim other = NewId()
        AddOperator(other, 1)
        Assert.Contains("value=""テスト""", s.Get("/User/EditUser/" & other))
        ' After the visit to the other operator's page, reposting the form rebuilds the pending
        ' edit for id before it is saved.
        s.Post("/User/EditUser/" & id, form)
        Assert.Contains("ユーザ更新完了", s.Post("/User/EditUserConfirm", "button", "保存"))
        Assert.Equal("Write,User Manager", Roles(id))
        Assert.Equal(Of Object)(True, Db.Scalar("SELECT ""LOCK"" AND NOT ""DISABLED"" AND ""OPERATOR_NAME"" = '編集 花子' FROM dbo.""MstUser"" WHERE ""OPERATOR_ID"" = $1", id))
        ' A fresh session logging on as the edited operator shows that LOCK is enforced at log-on,
        ' not merely stored.
        Assert.Contains("ロックされています", Site.Manager().LogOn(id, "Pass1234"))
    End Sub

    <Fact>
    Public Sub PasswordChangeStoresInitialPassword()
        Dim s = Admin(), id = NewId()
        AddOperator(id, 1)
        Assert.Contains("オペレータID: " & id, s.Get("/User/PasswordChange/" & id))
        Dim page = s.Post("/User/PasswordChange/" & id, "password", "Xyz789", "password2", "Xyz789", "button", "確認")
        Assert.Equal("/User/PasswordChangeConfirm", s.Url)
        Assert.Contains("オペレータID: " & id, page)
        Assert.Contains("パスワード: **********", page)
        ' 戻る returns to this operator's password page. The other operator's page is then opened,
        ' and the form is posted again before saving.
        s.Post("/User/PasswordChangeConfirm", "button", "戻る")
        Assert.Equal("/User/PasswordChange/" & id, s.Url)
        Dim other = NewId()
        AddOperator(other, 1)
        Assert.Contains("オペレータID: " & other, s.Get("/User/PasswordChange/" & other))
        s.Post("/User/PasswordChange/" & id, "password", "Xyz789", "password2", "Xyz789", "button", "確認")
        Assert.Contains("パスワード変更完了", s.Post("/User/PasswordChangeConfirm", "button", "保存"))
        ' Saving stores the new hash and sets INITIAL_PASSWORD. The next log-on with the new
        ' password therefore gets the initial-password message.
        Assert.Equal(Of Object)(True, Db.Scalar("SELECT ""INITIAL_PASSWORD"" FROM dbo.""MstUser"" WHERE ""OPERATOR_ID"" = $1
            AND ""ENCRYPTED_PASSWORD"" = encode(sha256(convert_to('Xyz789', 'UTF8')), 'base64')", id))
        Assert.Contains("初期化されたパスワードです", Site.Manager().LogOn(id, "Xyz789"))
    End Sub

    <Fact>
    Public Sub LoginLogFindsLogOnsNewestFirst()
        Dim id = NewId()
        AddOperator(id, 1)
        ' This operator logs on in a fresh session before admin does, so today's log holds this
        ' success before admin's later log-on.
        Site.Manager().LogOn(id, "Pass1234")
        Dim s = Admin()
        Assert.Contains("href=""/Log/LoginLog""", s.Get("/Log/LogMain"))
        Assert.Contains("href=""/Log/DownloadLog""", s.Get("/Log/LogMain"))
        ' Empty dates with an ID are an accepted search.
        Dim page = s.Post("/Log/LoginLog", "operator_id", id, "from_log_date", "", "to_log_date", "", "button", "検索")
        Assert.Matches($"<td>{id}</td><td>成功</td>", page)
        ' Today's date comes from the database's localtimestamp, in the YYYY/MM/DD form the date
        ' fields take.
        Dim today = CStr(Db.Scalar("SELECT to_char(localtimestamp, 'YYYY/MM/DD')"))
        page = s.Post("/Log/LoginLog", "operator_id", "", "from_log_date", today, "to_log_date", today, "button", "検索")
        ' IndexOf returns -1 when the text is missing. adminAt > 0 rules that out, and idAt >
        ' adminAt puts admin's row above this operator's.
        Dim adminAt = page.IndexOf("<td>admin</td>"), idAt = page.IndexOf($"<td>{id}</td>")
        Assert.True(adminAt > 0 AndAlso idAt > adminAt, "admin's later log-on is listed first, then the operator's")
    End Sub

    <Fact>
    Public Sub DownloadLogFindsDownloadsOfOperator()
        Dim id = NewId(), s = Admin()
        ' Values go in by column position. The file name is built from the same $1, and the row
        ' below expects the ID, the file name, the count 7 and the IP, in that order.
        Db.Scalar("INSERT INTO dbo.""DownloadLog"" VALUES ($1, 'list_' || $1 || '.csv', 7, localtimestamp, '10.1.2.3', 's')", id)
        Dim page = s.Post("/Log/DownloadLog", "operator_id", id, "from_log_date", "", "to_log_date", "", "button", "検索")
        Assert.Matches($"<td>{id}</td><td>list_{id}.csv</td><td>7</td><td>10.1.2.3</td>", page)
    End Sub

    <Fact>
    Public Sub NewUserChecksItsFields()
        Dim s = Admin()
        s.Post("/User/UserManager", "operator_id", "", "button", "新規登録")
        ' Fields holding only spaces must count as empty. Since password2 is empty as well, no
        ' mismatch message may appear.
        Dim page = s.Post("/User/NewUser", Fields({}, "operator_id", " ", "operator_name", " ", "password", " ", "password2", "", "button", "確認"))
        Assert.Equal("/User/NewUser", s.Url)
        For Each m In {"オペレータIDは必須項目です", "オペレータ名は必須項目です", "ロールは１つは選択してください", "パスワードは必須項目です"}
            Assert.Contains(m, page)
        Next
        Assert.DoesNotContain("異なっています", page)
        ' ① plus 20 名 is 21 characters, which breaks both the length rule and the
        ' machine-dependent-character rule. admin is an existing ID, abc123 has no upper-case
        ' letter, and password2 differs from password.
        page = s.Post("/User/NewUser", Fields({"Write"}, "operator_id", "admin", "operator_name", "①" & New String("名"c, 20),
                                               "password", "abc123", "password2", "abc124", "button", "確認"))
        For Each m In {"オペレータID(admin)はすでに登録されています", "オペレータ名は20文字以内で入力してください",
                       "オペレータ名に機種依存文字は使えません", PasswordRule, "パスワードとパスワード(確認)が異なっています"}
            Assert.Contains(m, page)
        Next
        ' With Write ticked, no role message may appear, and the box stays ticked on the
        ' redisplayed form.
        Assert.DoesNotContain("ロールは", page)
        Assert.Contains("checked=""checked"" id=""Write""", page)
        ' ab_c1234567 has 11 characters and an underscore, so it breaks both ID rules at once. The
        ' form keeps the bad value, and no row may be stored.
        page = s.Post("/User/NewUser", Fields({"Read"}, "operator_id", "ab_c1234567", "operator_name", "名前",
                                               "password", "Abc123", "password2", "Abc123", "button", "確認"))
        Assert.Contains("オペレータIDは半角英数字で入力してください", page)
        Assert.Contains("オペレータIDは10文字以内で入力してください", page)
        Assert.Contains("value=""ab_c1234567""", page)
        Assert.Equal(Of Object)(0L, Db.Scalar("SELECT count(*) FROM dbo.""MstUser"" WHERE ""OPERATOR_ID"" = 'ab_c1234567'"))
        ' 戻る, posted alone, leaves the form for the list without any field check.
        s.Post("/User/NewUser", "button", "戻る")
        Assert.Equal("/User/UserManager", s.Url)
    End Sub

    <Fact>
    Public Sub EditUserChecksNameAndRoles()
        Dim s = Admin(), id = NewId()
        AddOperator(id, 1)
        s.Get("/User/EditUser/" & id)
        Dim page = s.Post("/User/EditUser/" & id, Fields({}, "operator_name", " ", "button", "確認"))
        Assert.Equal("/User/EditUser/" & id, s.Url)
        Assert.Contains("オペレータ名は必須項目です", page)
        Assert.Contains("ロールは１つは選択してください", page)
        ' ㈱ plus 20 名 is 21 characters and contains a machine-dependent character. Read is ticked,
        ' so no role message may appear.
        page = s.Post("/User/EditUser/" & id, Fields({"Read", "lock"}, "operator_name", "㈱" & New String("名"c, 20), "button", "確認"))
        Assert.Contains("オペレータ名は20文字以内で入力してください", page)
        Assert.Contains("オペレータ名に機種依存文字は使えません", page)
        Assert.DoesNotContain("ロールは", page)
        Assert.Contains("value=""㈱名", page)
        Assert.Contains("checked=""checked"" id=""lock""", page)
        s.Post("/User/EditUser/" & id, "button", "戻る")
        Assert.Equal("/User/UserManager", s.Url)
        ' After a refused edit and 戻る, the stored row is unchanged: still unlocked, named テスト,
        ' with role Read.
        Assert.Equal(Of Object)(True, Db.Scalar("SELECT NOT ""LOCK"" AND ""OPERATOR_NAME"" = 'テスト' FROM dbo.""MstUser"" WHERE ""OPERATOR_ID"" = $1", id))
        Assert.Equal("Read", Roles(id))
    End Sub

    <Fact>
    Public Sub PasswordChangeChecksPassword()
        Dim s = Admin(), id = NewId()
        AddOperator(id, 1)
        Dim path = "/User/PasswordChange/" & id
        Assert.Contains("パスワードは必須項目です", s.Post(path, "password", "", "password2", "", "button", "確認"))
        Assert.Contains(PasswordRule, s.Post(path, "password", "abc123", "password2", "abc123", "button", "確認"))
        ' The password passes the rule but differs from its confirmation. Only the mismatch
        ' message may appear, and the page stays on this operator's form.
        Dim page = s.Post(path, "password", "Abc123", "password2", "Abc124", "button", "確認")
        Assert.Contains("パスワードとパスワード(確認)が異なっています", page)
        Assert.DoesNotContain(PasswordRule, page)
        Assert.Equal(path, s.Url)
        Assert.Contains("オペレータID: " & id, page)
        s.Post(path, "button", "戻る")
        Assert.Equal("/User/UserManager", s.Url)
        ' INITIAL_PASSWORD is still false, as AddOperator stored it, so nothing was saved.
        Assert.Equal(Of Object)(False, Db.Scalar("SELECT ""INITIAL_PASSWORD"" FROM dbo.""MstUser"" WHERE ""OPERATOR_ID"" = $1", id))
    End Sub

    ' Home/Maintenance clears the session, so each guarded request below starts from a fresh log-on.
    <Fact>
    Public Sub OperatorWithoutUserManagerRoleIsSentToMaintenance()
        Dim id = NewId()
        AddOperator(id, 1, 2, 3)
        ' reader logs on; nobody never does. Both must land on Maintenance for each guarded path.
        Dim reader = Site.Manager(), nobody = Site.Manager()
        reader.LogOn(id, "Pass1234")
        Assert.Equal("/Home", reader.Url)
        For Each path In {"/User/UserManager", "/User/EditUser/admin", "/User/PasswordChange/admin",
                          "/Log/LogMain", "/Log/LoginLog", "/Log/DownloadLog"}
            reader.LogOn(id, "Pass1234")
            reader.Get(path)
            Assert.Equal("/Home/Maintenance", reader.Url)
            ' A session with no log-on at all gets the same redirect.
            nobody.Get(path)
            Assert.Equal("/Home/Maintenance", nobody.Url)
        Next
        reader.LogOn(id, "Pass1234")
        ' Posts to the guarded screens are refused, not only GETs.
        reader.Post("/User/UserManager", "operator_id", "", "button", "新規登録")
        Assert.Equal("/Home/Maintenance", reader.Url)
        reader.LogOn(id, "Pass1234")
        reader.Post("/Log/LoginLog", "operator_id", id, "from_log_date", "", "to_log_date", "", "button", "検索")
        Assert.Equal("/Home/Maintenance", reader.Url)
    End Sub

    <Fact>
    Public Sub ConfirmAndNewUserPagesNeedTheStepBefore()
        Dim s = Site.Manager()
        For Each path In {"/User/NewUser", "/User/NewUserConfirm", "/User/EditUserConfirm", "/User/PasswordChangeConfirm"}
            ' Logs on again on each pass, because every redirect to Maintenance clears the
            ' session.
            s.LogOn("admin", "Admin123")
            s.Get(path)
            Assert.Equal("/Home/Maintenance", s.Url)
        Next
        For Each path In {"/User/NewUserConfirm", "/User/EditUserConfirm", "/User/PasswordChangeConfirm"}
            s.LogOn("admin", "Admin123")
            ' Posting 保存 when no values are pending is refused as well.
            s.Post(path, "button", "保存")
            Assert.Equal("/Home/Maintenance", s.Url)
        Next
        ' Saving a new operator ends the token: the confirm page cannot be saved twice.
        Dim id = NewId()
        s.LogOn("admin", "Admin123")
        s.Post("/User/UserManager", "operator_id", "", "button", "新規登録")
        s.Post("/User/NewUser", Fields({"Read"}, "operator_id", id, "operator_name", "二重", "password", "Abc123", "password2", "Abc123", "button", "確認"))
        s.Post("/User/NewUserConfirm", "button", "保存")
        Assert.Equal("/User/MessageBox", s.Url)
        s.Post("/User/NewUserConfirm", "button", "保存")
        Assert.Equal("/Home/Maintenance", s.Url)
    End Sub

    <Fact>
    Public Sub LogSearchesCheckTheirDates()
        Dim s = Admin()
        For Each log In {"LoginLog", "DownloadLog"}
            ' The lambda captures log, so each pass of the loop searches its own screen.
            Dim search = Function(id As String, fromDate As String, toDate As String) _
                s.Post("/Log/" & log, "operator_id", id, "from_log_date", fromDate, "to_log_date", toDate, "button", "検索")
            ' All three fields are blank once trimmed, which gives the no-condition message on the
            ' right screen.
            Dim page = search(" ", " ", " ")
            Assert.Contains("検索条件を入力してください", page)
            Assert.Contains(If(log = "LoginLog", "<h2>ログインログ</h2>", "<h2>ダウンロードログ</h2>"), page)
            ' A search with only one of the two dates is refused, whether or not an ID is given.
            Assert.Contains("開始日付と終了日付は両方とも入力してください", search("", "2024/01/01", ""))
            page = search("admin", "", "2024/01/01")
            Assert.Contains("開始日付と終了日付は両方とも入力してください", page)
            ' No result table is drawn, and the ID stays in the form.
            Assert.DoesNotContain("<table", page)
            Assert.Contains("value=""admin""", page)
            ' 2024/02/30 is in the right shape but is not a real date, while 2024/1/x is
            ' malformed. Each gets its own message, and the bad value is kept.
            page = search("", "2024/02/30", "2024/1/x")
            Assert.Contains("開始日付は有効な日付(YYYY/MM/DD)で入力してください", page)
            Assert.Contains("終了日付は有効な日付(YYYY/MM/DD)で入力してください", page)
            Assert.Contains("value=""2024/02/30""", page)
        Next
    End Sub

    <Fact>
    Public Sub LogSearchesPageByTwentyNewestFirstWithinTheDates()
        Dim s = Admin()
        For Each t In {New String() {"LoginLog", """LOGIN_SUCCESSFUL"", ""LOGIN_DATE"""},
                       New String() {"DownloadLog", """DOWNLOAD_FILENAME"", ""DOWNLOAD_COUNT"", ""DOWNLOAD_DATE"""}}
            ' LoginLog rows get a success flag and DownloadLog rows get a file name and count;
            ' t(1) names those columns in the same order. In the insert, g = -1 gives 02-02 23:00
            ' and g = 0 to 20 give the 21 rows on the day.
            Dim id = NewId(), values = If(t(0) = "LoginLog", "$1, true", "$1, 'f.csv', 1")
            ' 21 rows on 2001/02/03 from 00:00 to 20:00, and one row the day before and after.
            Db.Scalar($"INSERT INTO dbo.""{t(0)}"" (""OPERATOR_ID"", {t(1)}, ""IP_ADDRESS"", ""SESSION_ID"")
                        SELECT {values}, timestamp '2001-02-03' + g * interval '1 hour', 'ip', 's'
                        FROM generate_series(-1, 20) g UNION ALL SELECT {values}, timestamp '2001-02-04 01:00', 'ip', 's'", id)
            Dim page = s.Post("/Log/" & t(0), "operator_id", id, "from_log_date", "2001/02/03", "to_log_date", "2001/02/03", "button", "検索")
            ' Page one holds 20 of the 21 rows in range, newest first. That pushes 00:00 to page
            ' two, and the days before and after never appear.
            Assert.Equal(20, Rows(page, id))
            Assert.True(page.IndexOf("2001/02/03 20:00:00") < page.IndexOf("2001/02/03 19:00:00"), "newest first")
            Assert.DoesNotContain("2001/02/03 00:00:00", page)
            Assert.Contains("value=""次頁""", page)
            Assert.DoesNotContain("value=""前頁""", page)
            page = s.Post("/Log/" & t(0), "operator_id", id, "from_log_date", "2001/02/03", "to_log_date", "2001/02/03", "button", "次頁")
            Assert.Equal(1, Rows(page, id))
            Assert.Contains("2001/02/03 00:00:00", page)
            Assert.Contains("value=""前頁""", page)
            Assert.DoesNotContain("value=""次頁""", page)
            page = s.Post("/Log/" & t(0), "operator_id", id, "from_log_date", "2001/02/03", "to_log_date", "2001/02/03", "button", "前頁")
            Assert.Contains("2001/02/03 20:00:00", page)
            s.Post("/Log/" & t(0), "operator_id", id, "from_log_date", "2001/02/03", "to_log_date", "2001/02/03", "button", "次頁")
            ' A new 検索 issued after 次頁 starts again at page one, with 20 rows.
            Assert.Equal(20, Rows(s.Post("/Log/" & t(0), "operator_id", id, "from_log_date", "2001/02/03", "to_log_date", "2001/02/03", "button", "検索"), id))
        Next
    End Sub
End Class
