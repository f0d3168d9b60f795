Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The public application form (001_WebForm): its jobs, then the rules they rest on.</summary>
Public Class WebFormTests
    ''' <summary>
    ''' Name, value pairs of an entry that passes every check. Send starts from these values and
    ''' overrides them by name.
    ''' </summary>
    Private Shared ReadOnly Valid As String() = {
        "kanji_sei", "佐藤", "kanji_mei", "花子", "kana_sei", "サトウ", "kana_mei", "ハナコ",
        "birth_year", "1990", "birth_month", "2", "birth_day", "28", "gender", "2", "zip1", "812", "zip2", "0011",
        "address1", "福岡県", "address2", "福岡市博多区", "address3", "博多駅前１丁目", "address4", "",
        "tel1", "092", "tel2", "123", "tel3", "4567", "m_tel1", "", "m_tel2", "", "m_tel3", "",
        "e_mail", "hanako@test.example", "e_mail2", "hanako@test.example", "occupation", "4"}

    ''' <summary>Posts "次へ" on Entry with the valid values, changed by name, value pairs (Nothing leaves the field out).</summary>
    Private Shared Function Send(site As Site, code As String, ParamArray changes() As String) As String
        ' A dictionary, so a change replaces the valid value instead of posting the field a second
        ' time.
        Dim f As New Dictionary(Of String, String)
        For i = 0 To Valid.Length - 1 Step 2 : f(Valid(i)) = Valid(i + 1) : Next
        f("watermark") = code : f("button") = "次へ"
        For i = 0 To changes.Length - 1 Step 2 : f(changes(i)) = changes(i + 1) : Next
        ' Fields set to Nothing are dropped. This lets a test leave a field out entirely, as
        ' BirthGenderZipAndAddressChecks does with gender.
        Return site.Post("/Home/Entry", f.Where(Function(p) p.Value IsNot Nothing).SelectMany(Function(p) {p.Key, p.Value}).ToArray())
    End Function

    ''' <summary>Opens Entry and returns the session's image code, which the Test Data button leaves in the form.</summary>
    Private Shared Function Code(site As Site) As String
        ' The GET comes first so that a session exists; the Test Data post then renders that
        ' session's code.
        site.Get("/Home/Entry")
        Dim page = site.Post("/Home/Entry", "button", "Test Data")
        ' Captures the five digits in the watermark field's value.
        Return Regex.Match(page, "name=""watermark""[^>]*value=""(\d{5})""").Groups(1).Value
    End Function

    Private Shared Function Errors(page As String) As String()
        ' Returns the text of each <li> in page order. The lazy .*? stops at the first </li>, so
        ' items on one line stay separate.
        Return Regex.Matches(page, "<li>(.*?)</li>").Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Private Shared Sub AssertErrors(page As String, ParamArray expected() As String)
        ' Compares the whole list in order, so any extra, missing or reordered message fails.
        Assert.Equal(expected, Errors(page))
    End Sub

    <Fact>
    Public Sub EntryShowsTheFormWithTheSiteLabel()
        Dim s = Site.WebForm()
        Dim page = s.Get("/Home/Entry")
        Assert.Contains("<title>DEV 申込フォーム</title>", page)
        ' Every text field from Valid plus watermark. Gender and occupation are checked separately
        ' because they render as radio buttons and a select.
        For Each name In Valid.Where(Function(x, i) i Mod 2 = 0).Where(Function(n) n <> "gender" AndAlso n <> "occupation").Append("watermark")
            Assert.Contains($"name=""{name}""", page)
        Next
        Assert.Contains("name=""gender"" type=""radio"" value=""1"" /> 男性", page)
        Assert.Contains("name=""gender"" type=""radio"" value=""2"" /> 女性", page)
        Assert.Contains("<select id=""occupation"" name=""occupation""><option value=""0"">選択してください</option>", page)
        Assert.Matches("<img src=""../Home/watermark\?s=\d+""", page)
        Assert.Contains("<input type=""submit"" name=""button"" value=""次へ"" />", page)
        Assert.Contains("<input type=""submit"" name=""button"" value=""Test Data"" />", page)
        Assert.Contains("""/Postal/Postal/""", page)
    End Sub

    <Fact>
    Public Sub WatermarkIsAJpeg()
        Dim s = Site.WebForm()
        s.Get("/Home/Entry")
        ' The image is read in the same session that opened Entry. FF D8 is the JPEG
        ' start-of-image marker, and more than 300 bytes rules out an empty body.
        Dim image = s.Bytes("/Home/watermark")
        Assert.Equal(Net.HttpStatusCode.OK, s.Status)
        Assert.Equal({CByte(&HFF), CByte(&HD8)}, image.Take(2).ToArray())
        Assert.True(image.Length > 300)
    End Sub

    <Fact>
    Public Sub TestDataFillsTheSampleAndTheSessionCode()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' This is the second Test Data post; Code already made the first.
        Dim page = s.Post("/Home/Entry", "button", "Test Data")
        For Each v In {"山田", "太郎", "ヤマダ", "タロウ", "1975", "東京都", "千代田区", "a@test.example"}
            Assert.Contains($"value=""{v}""", page)
        Next
        Assert.Contains("checked=""checked"" id=""gender1""", page)
        Assert.Contains("<option selected=""selected"" value=""1"">会社員</option>", page)
        Assert.Matches("^\d{5}$", code)
        ' The code taken from the Test Data page passes the image check.
        Send(s, code)
        Assert.Equal("/Home/Confirm", s.Url)
    End Sub

    <Fact>
    Public Sub ConfirmShowsTheValuesAndBackRefillsTheForm()
        Dim s = Site.WebForm()
        Dim page = Send(s, Code(s))
        Assert.Equal("/Home/Confirm", s.Url)
        ' The birth date is shown as 1990年2月28日 and the gender and occupation codes as their
        ' names. The empty mobile number appears as >--<.
        For Each v In {"佐藤 花子", "サトウ ハナコ", "1990年2月28日", ">女性<", "812-0011", "福岡県福岡市博多区博多駅前１丁目", "092-123-4567", ">--<", "hanako@test.example", ">学生<"}
            Assert.Contains(v, page)
        Next
        ' 戻る leads to the site root, which serves the entry form refilled with the pending values.
        page = s.Post("/Home/Confirm", "button", "戻る")
        Assert.Equal("/", s.Url)
        For Each v In {"佐藤", "ハナコ", "28", "0011", "博多駅前１丁目", "4567", "hanako@test.example"}
            Assert.Contains($"value=""{v}""", page)
        Next
        Assert.Contains("checked=""checked"" id=""gender2""", page)
        Assert.Contains("<option selected=""selected"" value=""4"">学生</option>", page)
        ' After 戻る, a GET of Confirm sends the browser back to / as well.
        s.Get("/Home/Confirm")
        Assert.Equal("/", s.Url)
    End Sub

    <Fact>
    Public Sub ConfirmNextStoresTheApplicationAndThanks()
        Dim s = Site.WebForm()
        ' The mobile number and address4 are filled so that every column of the stored row has a
        ' value.
        Send(s, Code(s), "kanji_mei", "美咲", "kana_mei", "ミサキ", "address4", "グランド２０１", "m_tel1", "080", "m_tel2", "1111", "m_tel3", "2222")
        Dim page = s.Post("/Home/Confirm", "button", "次へ")
        Assert.Equal("/Home/Thankyou", s.Url)
        Dim number = Regex.Match(page, "<strong id=""request_no"">(\d{10})</strong>").Groups(1).Value
        Assert.NotEmpty(number)
        ' The birth date is stored as yyyyMMdd, the codes sit next to their texts, and a new
        ' application gets status 1 with text 受付.
        Assert.Equal("佐藤|美咲|サトウ|ミサキ|19900228|2|女性|812|0011|福岡県|福岡市博多区|博多駅前１丁目|グランド２０１|092|123|4567|080|1111|2222|hanako@test.example|4|学生|1|受付",
            CStr(Db.Scalar("SELECT concat_ws('|', ""SEI_KANJI"", ""MEI_KANJI"", ""SEI_KANA"", ""MEI_KANA"", ""BIRTH_DATE"", ""GENDER"", ""GENDER_TEXT"", ""ZIP1"", ""ZIP2"", ""ADDRESS1"", ""ADDRESS2"", ""ADDRESS3"", ""ADDRESS4"", ""TEL1"", ""TEL2"", ""TEL3"", ""M_TEL1"", ""M_TEL2"", ""M_TEL3"", ""E_MAIL"", ""OCCUPATION"", ""OCCUPATION_TEXT"", ""STATUS"", ""STATUS_TEXT"") FROM dbo.""RequestData"" WHERE ""SEQ_ID"" = $1", CInt(number))))
        ' The thank-you page opens only once; a second GET goes back to /.
        s.Get("/Home/Thankyou")
        Assert.Equal("/", s.Url)
    End Sub

    <Fact>
    Public Sub ConfirmAndThankyouOpenedDirectlyLeadToEntry()
        Dim s = Site.WebForm()
        For Each path In {"/Home/Confirm", "/Home/Thankyou"}
            Assert.Contains("<h2>申込フォーム</h2>", s.Get(path))
            Assert.Equal("/", s.Url)
        Next
        ' Posting Confirm also needs the entry just before it to have passed, and a session.
        Dim mail = $"failed{DateTime.Now.Ticks:x}@test.example"
        ' A passing entry is followed by one with a wrong code. The failed entry replaces the
        ' passed one, so 次へ on Confirm is refused and nothing with this mail is stored.
        Send(s, Code(s))
        Send(s, "00000", "e_mail", mail, "e_mail2", mail)
        s.Post("/Home/Confirm", "button", "次へ")
        Assert.Equal("/", s.Url)
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM dbo.""RequestData"" WHERE ""E_MAIL"" = $1", mail))
        For Each button In {"次へ", "戻る"}
            ' Each call opens a fresh session with no entry, and either button leads to the form.
            Assert.Contains("<h2>申込フォーム</h2>", Site.WebForm().Post("/Home/Confirm", "button", button))
        Next
    End Sub

    <Fact>
    Public Sub DatabaseFailureLeadsToMaintenance()
        ' The tick-based tag keeps the mail and constraint names unique to this run.
        Dim tag = DateTime.Now.Ticks.ToString("x"), mail = $"fail{tag}@test.example", rule = "reject_" & tag
        ' NOT VALID skips checking existing rows. The constraint rejects only this test's mail,
        ' which makes the application insert fail.
        Db.Scalar($"ALTER TABLE dbo.""RequestData"" ADD CONSTRAINT {rule} CHECK (""E_MAIL"" <> '{mail}') NOT VALID")
        Try
            Dim s = Site.WebForm()
            Send(s, Code(s), "e_mail", mail, "e_mail2", mail)
            Assert.Contains("メンテナンス中", s.Post("/Home/Confirm", "button", "次へ"))
            Assert.Equal("/Home/Maintenance", s.Url)
            ' A failed save leaves no thank-you page to open.
            s.Get("/Home/Thankyou")
            Assert.Equal("/", s.Url)
        Finally
            ' Dropped in Finally, so the table is restored even when an assert fails.
            Db.Scalar($"ALTER TABLE dbo.""RequestData"" DROP CONSTRAINT {rule}")
        End Try
        Assert.Equal(0L, Db.Scalar("SELECT count(*) FROM dbo.""RequestData"" WHERE ""E_MAIL"" = $1", mail))
    End Sub

    <Fact>
    Public Sub PostalShowsTheAddressPartsOfTheCode()
        Dim s = Site.WebForm()
        Assert.Contains("<span id=""postal_address1"">大阪府</span><span id=""postal_address2"">大阪市北区</span><span id=""postal_address3"">梅田</span>", s.Get("/Postal/Postal/5300001"))
        ' An unknown code still renders the three spans, empty.
        Assert.Contains("<span id=""postal_address1""></span><span id=""postal_address2""></span><span id=""postal_address3""></span>", s.Get("/Postal/Postal/9999999"))
    End Sub

    <Fact>
    Public Sub ImageCodeEmptyWrongAndFiveWrongCodes()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' An empty code has its own message.
        AssertErrors(Send(s, ""), "画像認証コードを入力してください")
        For i = 1 To 4
            ' Four wrong codes in a row still show the form.
            AssertErrors(Send(s, "00000"), "画像認証コードが間違っています")
            Assert.Equal("/Home/Entry", s.Url)
        Next
        ' The right code resets the count. Otherwise the first wrong code below would be the fifth
        ' in total and would already lead to the error page.
        Send(s, code)
        Assert.Equal("/Home/Confirm", s.Url)
        For i = 1 To 4
            AssertErrors(Send(s, "00000"), "画像認証コードが間違っています")
        Next
        ' The fifth wrong code in a row after the reset leads to WatermarkError.
        Assert.Contains("<h2>画像認証エラー</h2>", Send(s, "00000"))
        Assert.Equal("/Home/WatermarkError", s.Url)
    End Sub

    <Fact>
    Public Sub NameChecks()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' The same code is reused on every send, since field errors alone do not change it. An
        ' empty kana_mei gets both the required message and the katakana message.
        Dim page = Send(s, code, "kanji_sei", "", "kanji_mei", New String("山"c, 21), "kana_sei", "やまだ", "kana_mei", "")
        Assert.Equal("/Home/Entry", s.Url)
        ' The bad hiragana value is kept in the form.
        Assert.Contains("value=""やまだ""", page)
        AssertErrors(page, "姓（漢字）は必須です", "名（漢字）は２０文字以内で入力してください", "姓（カナ）はカタカナで入力してください",
            "名（カナ）は必須です", "名（カナ）はカタカナで入力してください")
        ' ａ１① breaks three rules at once, reported as alphabet, then digit, then machine-dependent
        ' character.
        AssertErrors(Send(s, code, "kanji_sei", "ａ１①", "kanji_mei", "花ｺ", "kana_sei", New String("ア"c, 21), "kana_mei", "ハナコ"),
            "姓（漢字）に全角アルファベットは使えません", "姓（漢字）に全角数字は使えません", "姓（漢字）に機種依存文字は使えません",
            "名（漢字）に半角文字は使えません", "姓（カナ）は２０文字以内で入力してください")
        ' ヴァー and twenty ー pass the kana checks; only the three kanji_mei rules fail.
        AssertErrors(Send(s, code, "kanji_mei", "Ｈ２㈱", "kana_sei", "ヴァー", "kana_mei", New String("ー"c, 20)),
            "名（漢字）に全角アルファベットは使えません", "名（漢字）に全角数字は使えません", "名（漢字）に機種依存文字は使えません")
    End Sub

    <Fact>
    Public Sub BirthGenderZipAndAddressChecks()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' 2001 is not a leap year, so February 29 is invalid. zip1 has two digits and address4 has
        ' 41 characters.
        AssertErrors(Send(s, code, "birth_year", "2001", "birth_day", "29", "gender", Nothing, "zip1", "12", "zip2", "12a4", "address1", "", "address2", "A区", "address3", "①", "address4", New String("ア"c, 41)),
            "有効な生年月日でありません", "性別を選択してください", "郵便番号(前半３桁)は３桁の数字で入力してください",
            "郵便番号(後半４桁)は４桁の数字で入力してください", "都道府県を入力してください", "市区郡に半角文字は使えません",
            "町名・番地に機種依存文字は使えません", "マンション・アパート名は４０文字以内で入力してください")
        ' Month 13 is invalid and zip2 has only three digits.
        AssertErrors(Send(s, code, "birth_month", "13", "zip1", "1a3", "zip2", "123", "address1", "東京 都", "address2", "", "address3", "", "address4", "ﾋﾞﾙ①"),
            "有効な生年月日でありません", "郵便番号(前半３桁)は３桁の数字で入力してください", "郵便番号(後半４桁)は４桁の数字で入力してください",
            "都道府県に半角文字は使えません", "市区郡を入力してください", "町名・番地を入力してください",
            "マンション・アパート名に半角文字は使えません", "マンション・アパート名に機種依存文字は使えません")
        ' Thirty characters plus one is 31, one over the limit, and the message order is asserted.
        AssertErrors(Send(s, code, "address1", New String("県"c, 30) & "Ⅰ", "address2", New String("市"c, 30) & "㈱", "address3", "1丁目", "address4", New String("ア"c, 40)),
            "都道府県に機種依存文字は使えません", "都道府県は３０文字以内で入力してください", "市区郡に機種依存文字は使えません",
            "市区郡は３０文字以内で入力してください", "町名・番地に半角文字は使えません")
        AssertErrors(Send(s, code, "address3", New String("町"c, 41)), "町名・番地は４０文字以内で入力してください")
        ' Exactly 40 characters pass, with address4 left empty.
        Send(s, code, "address3", New String("町"c, 40), "address4", "")
        Assert.Equal("/Home/Confirm", s.Url)
    End Sub

    <Fact>
    Public Sub PhoneChecks()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' Valid's mobile fields are already empty, so clearing the home number leaves neither
        ' number, which gives one message.
        AssertErrors(Send(s, code, "tel1", "", "tel2", "", "tel3", ""), "自宅電話番号か携帯電話番号を入力してください")
        ' tel1 has seven digits, and tel3 breaks both the length rule and the digit rule. The full
        ' message order is asserted.
        AssertErrors(Send(s, code, "tel1", "0921234", "tel2", "", "tel3", "12a", "m_tel1", "09", "m_tel2", "12345"),
            "自宅電話番号（市外局番）は６桁以内で入力してください", "自宅電話番号（枝番）は４桁で入力してください",
            "自宅電話番号（局番）を入力してください", "自宅電話番号（枝番）は数字で入力してください",
            "携帯電話番号（先頭３桁）は３桁で入力してください", "携帯電話番号（中央４桁）は４桁で入力してください",
            "携帯電話番号（末尾４桁）を入力してください")
        AssertErrors(Send(s, code, "tel1", "0a", "tel2", "12345b", "tel3", "", "m_tel2", "12a4", "m_tel3", "5678"),
            "自宅電話番号（局番）は５桁以内で入力してください", "自宅電話番号（枝番）を入力してください",
            "自宅電話番号（市外局番）は数字で入力してください", "自宅電話番号（局番）は数字で入力してください",
            "携帯電話番号（先頭３桁）を入力してください", "携帯電話番号（中央４桁）は数字で入力してください")
        AssertErrors(Send(s, code, "tel1", "", "tel2", "1", "m_tel1", "0a0", "m_tel3", "12a45"),
            "自宅電話番号（市外局番）を入力してください", "携帯電話番号（末尾４桁）は４桁で入力してください",
            "携帯電話番号（中央４桁）を入力してください", "携帯電話番号（先頭３桁）は数字で入力してください",
            "携帯電話番号（末尾４桁）は数字で入力してください")
        ' An empty home number with a complete mobile number passes.
        Send(s, code, "tel1", "", "tel2", "", "tel3", "", "m_tel1", "090", "m_tel2", "1234", "m_tel3", "5678")
        Assert.Equal("/Home/Confirm", s.Url)
    End Sub

    <Fact>
    Public Sub MailAndOccupationChecks()
        Dim s = Site.WebForm()
        Dim code = WebFormTests.Code(s)
        ' Occupation 0 is the 選択してください option, so it counts as nothing chosen.
        AssertErrors(Send(s, code, "e_mail", "", "occupation", "0"), "メールアドレスを入力してください", "職業を選択してください")
        ' 45 + 8 = 53 characters, which is over 50, and the address fails the format check. The
        ' mismatch with e_mail2 is not reported while the address itself is invalid.
        AssertErrors(Send(s, code, "e_mail", New String("a"c, 45) & "@example", "e_mail2", "x"),
            "メールアドレスは５０文字以内で入力してください", "正しいメールアドレスを入力してください")
        ' A valid but different confirmation address gets only the mismatch message.
        AssertErrors(Send(s, code, "e_mail2", "hanako@test.example.jp"), "メールアドレス（確認）が間違っています")
    End Sub
End Class
