' Runs a three-step registration flow (Entry, Confirm, Thankyou) guarded by an image code. The
' session carries all state between requests: the typed data, the current code, a wrong-code
' counter and a page ID. Entry GET issues the code, which watermark draws as a JPEG. Entry POST
' validates the input and, on success, sets the page ID that Confirm GET and Confirm POST require.
' Confirm POST writes the record to the database and sets the page ID that Thankyou requires.
' Thankyou and Maintenance clear the session, so the next Entry GET begins with a new code and an
' empty form.
Imports System.IO
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Web.Mvc

<HandleError()> _
Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Draws the session's code in orange on a white 100x20 bitmap and returns it as a JPEG. All
    ''' bytes are written to the MemoryStream before the font, graphics and bitmap are disposed, so
    ''' disposing them does not affect the returned image.
    ''' </summary>
    Function watermark() As ActionResult
        Dim MyBitMap As New Bitmap(100, 20)

        Dim MyGraphics As Graphics = Graphics.FromImage(MyBitMap)
        Dim MyFont As Font = New Font("MS UI Gothic", 16, FontStyle.Bold)

        MyGraphics.Clear(Color.White)

        ' Reads the code Entry GET stored under WaterMarkNo. Entry POST compares the user's answer
        ' to that same value, so this image and the check always agree within one session.
        MyGraphics.DrawString(Session.Item("WaterMarkNo"), MyFont, Brushes.Orange, 0.0F, 0.0F)

        Response.ContentType = "image/jpeg"
        Dim MyMemoryStream As New MemoryStream()
        MyBitMap.Save(MyMemoryStream, Imaging.ImageFormat.Jpeg)
        MyFont.Dispose()
        MyGraphics.Dispose()
        MyBitMap.Dispose()
        ' Rewinds to the start; after Save the position is at the end, and FileStreamResult reads
        ' from the current position.
        MyMemoryStream.Seek(0, SeekOrigin.Begin)
        Return New FileStreamResult(MyMemoryStream, "image/jpeg")
    End Function

    ''' <summary>
    ''' Renders the entry form. It is also called directly by Entry POST to redisplay the form, so
    ''' everything it sets must also work when ModelState already holds errors.
    ''' </summary>
    Function Entry() As ActionResult

        Response.CacheControl = "no-cache"

        ' With TEST_MODE set to ON, the view gets a second submit button. It posts button=Test
        ' Data, which Entry POST sends to its sample-data branch.
        If (Util.GetAppSetting("TEST_MODE").ToUpper = "ON") Then
            ViewData.Item("testdata") = "<input type=""submit"" name=""button"" value=""Test Data"" />"
        Else
            ViewData.Item("testdata") = ""
        End If

        Dim obj As EntryData = TryCast(Session("EntryData"), EntryData)

        ' The code is created only once per session, so reloading the form or coming back from
        ' Confirm keeps the same code until the session is cleared.
        If Session.Item("WaterMarkNo") Is Nothing Then
            Session.Item("WaterMarkNo") = GetRandomNumber(10000, 99999).ToString
        End If

        ' The tick count makes each URL different, so the browser requests the image again instead
        ' of showing a cached one.
        ViewData.Item("watermarkUrl") = "../Home/watermark?s=" & System.DateTime.Now.Ticks

        ' Only initialised when absent, so reloading Entry does not reset wrong-code attempts;
        ' only a successful Entry POST or a session clear resets the count.
        If Session.Item("WatermarkErrorCount") Is Nothing Then
            Session.Item("WatermarkErrorCount") = 0
        End If

        ' Code "2" fills the occupation choices and code "1" the gender choices. Entry POST passes
        ' the same codes to Util.GetDataName to turn the chosen value back into its display text.
        Dim occupationList As New List(Of SelectListItem)()
        Util.AddListItem(occupationList, "2")

        Dim occupationSelectList As SelectList
        ' IsBack is set whenever entered data should be refilled: after a failed POST, on the
        ' test-data branch, or on Back from Confirm. Without it the lists show no preselected
        ' item.
        If obj IsNot Nothing AndAlso obj.IsBack Then

            occupationSelectList = New SelectList(occupationList, "Value", "Text", obj.OCCUPATION)
        Else
            occupationSelectList = New SelectList(occupationList, "Value", "Text")
        End If
        ViewData("occupation") = occupationSelectList

        Dim genderList As List(Of SelectListItem) = New List(Of SelectListItem)
        Util.AddListItem(genderList, "1")

        ' Gender is not built as a SelectList; the first list item whose Value equals the saved
        ' GENDER is marked selected, and the list becomes the view's model.
        If obj IsNot Nothing AndAlso obj.IsBack Then

            For Each itm As SelectListItem In genderList
                If itm.Value = obj.GENDER Then
                    itm.Selected = True
                    Exit For
                End If
            Next
        End If

        ' Refills every text box from the saved data, including the code the user typed, so a
        ' failed POST does not wipe the form.
        If obj IsNot Nothing AndAlso obj.IsBack Then

            ViewData.Item("kanji_sei_value") = obj.KANJI_SEI
            ViewData.Item("kanji_mei_value") = obj.KANJI_MEI
            ViewData.Item("kana_sei_value") = obj.KANA_SEI
            ViewData.Item("kana_mei_value") = obj.KANA_MEI
            ViewData.Item("birth_year_value") = obj.BIRTH_DATE_YEAR
            ViewData.Item("birth_month_value") = obj.BIRTH_DATE_MONTH
            ViewData.Item("birth_day_value") = obj.BIRTH_DATE_DAY
            ViewData.Item("zip1_value") = obj.ZIP1
            ViewData.Item("zip2_value") = obj.ZIP2
            ViewData.Item("address1_value") = obj.ADDRESS1
            ViewData.Item("address2_value") = obj.ADDRESS2
            ViewData.Item("address3_value") = obj.ADDRESS3
            ViewData.Item("address4_value") = obj.ADDRESS4
            ViewData.Item("tel1_value") = obj.TEL1
            ViewData.Item("tel2_value") = obj.TEL2
            ViewData.Item("tel3_value") = obj.TEL3
            ViewData.Item("m_tel1_value") = obj.M_TEL1
            ViewData.Item("m_tel2_value") = obj.M_TEL2
            ViewData.Item("m_tel3_value") = obj.M_TEL3
            ViewData.Item("e_mail_value") = obj.E_MAIL
            ViewData.Item("e_mail2_value") = obj.E_MAIL2

            ViewData.Item("watermark_value") = obj.WatermarkNo
        End If

        Return View(genderList)
    End Function

    ''' <summary>
    ''' Handles both the 次へ button and any other submit button on the entry form.
    ''' </summary>
    <HttpPost()> _
    Function Entry(ByVal collection As FormCollection) As ActionResult

        ' obj is always a new object, so nothing from an earlier EntryData in the session is
        ' carried over; every field is read again from the post.
        Dim obj As EntryData = New EntryData
        ' Any post to Entry takes the user back to the entry step; only a valid one moves on.
        Session.Item(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Entry

        If collection("button") = "次へ" Then
            If (Session("WatermarkErrorCount") Is Nothing AndAlso obj IsNot Nothing AndAlso obj.IsBack) Then
                Session.Item("WatermarkErrorCount") = 0
            End If

            ' Each of these form fields must be present in the post; Trim on a missing field
            ' throws before any validation runs.
            obj.KANJI_SEI = collection("kanji_sei").Trim
            obj.KANJI_MEI = collection("kanji_mei").Trim
            obj.KANA_SEI = collection("kana_sei").Trim
            obj.KANA_MEI = collection("kana_mei").Trim
            obj.BIRTH_DATE_YEAR = collection("birth_year").Trim
            obj.BIRTH_DATE_MONTH = collection("birth_month").Trim
            obj.BIRTH_DATE_DAY = collection("birth_day").Trim
            ' When no gender radio is checked, the field is absent and GENDER stays Nothing, which
            ' ValidateProc reports as not selected.
            obj.GENDER = IIf(collection("gender") Is Nothing, Nothing, CInt(collection("gender")))
            obj.GENDER_TEXT = Util.GetDataName("1", collection("gender"))
            obj.ZIP1 = collection("zip1").Trim
            obj.ZIP2 = collection("zip2").Trim
            obj.ADDRESS1 = collection("address1").Trim
            obj.ADDRESS2 = collection("address2").Trim
            obj.ADDRESS3 = collection("address3").Trim
            obj.ADDRESS4 = collection("address4").Trim
            obj.TEL1 = collection("tel1").Trim
            obj.TEL2 = collection("tel2").Trim
            obj.TEL3 = collection("tel3").Trim
            obj.M_TEL1 = collection("m_tel1").Trim
            obj.M_TEL2 = collection("m_tel2").Trim
            obj.M_TEL3 = collection("m_tel3").Trim
            obj.E_MAIL = collection("e_mail").Trim
            obj.E_MAIL2 = collection("e_mail2").Trim
            ' The occupation value must convert with CInt; ValidateProc treats 0 as not selected.
            obj.OCCUPATION = CInt(collection("occupation"))
            obj.OCCUPATION_TEXT = Util.GetDataName("2", collection("occupation"))
            ' The client address and session ID are stored with the entry and later passed to
            ' insertRequest by Confirm POST.
            obj.IP_ADDRESS = System.Web.HttpContext.Current.Request.UserHostAddress
            obj.SESSION_ID = Session.SessionID

            ' The data is saved with IsBack set before validation, so that Entry(), called below
            ' on failure, refills the form from it.
            obj.IsBack = True
            Session.Item("EntryData") = obj

            ValidateProc(obj)
            ' An empty code gives a message but does not count as a wrong attempt; only a
            ' non-matching non-empty code raises the counter.
            If collection("watermark") = "" Then
                ModelState.AddModelError("", "画像認証コードを入力してください")
            ElseIf collection("watermark") <> Session.Item("WaterMarkNo") Then
                ModelState.AddModelError("", "画像認証コードが間違っています")

                ' Example: at count 4 a fifth wrong code makes it 5, and the request goes to
                ' WatermarkError. The counter is not reset there, so after returning to Entry the
                ' next wrong code (count 6) redirects again at once.
                Session.Item("WatermarkErrorCount") += 1

                If Session.Item("WatermarkErrorCount") >= 5 Then
                    Return RedirectToAction("WatermarkError", "Home")
                End If
            End If

            ' ValidateProc and the code check both add to ModelState, so all messages from both
            ' are shown together on the redisplayed form.
            If ModelState.IsValid = False Then

                Return Entry()
            End If

            ' From here on the input is valid; setting the Confirm page ID is the only way Confirm
            ' GET and Confirm POST become reachable.
            obj.IsBack = False
            ' Confirm GET compares against this page ID.
            Session.Item(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Confirm
            Session.Item("WatermarkErrorCount") = 0 '正常入力に出来た場合
            Return RedirectToAction("Confirm", "Home")
        ElseIf (Util.GetAppSetting("TEST_MODE").ToUpper <> "ON") Then
            Return RedirectToAction("Entry", "Home")
        Else
            '入力画面のリセット
            obj.KANJI_SEI = "山田"
            obj.KANJI_MEI = "太郎"
            obj.KANA_SEI = "ヤマダ"
            obj.KANA_MEI = "タロウ"
            obj.BIRTH_DATE_YEAR = "1975"
            obj.BIRTH_DATE_MONTH = "1"
            obj.BIRTH_DATE_DAY = "1"
            obj.GENDER = 1
            obj.GENDER_TEXT = Util.GetDataName("1", 1)
            obj.ZIP1 = "100"
            obj.ZIP2 = "0001"
            obj.ADDRESS1 = "東京都"
            obj.ADDRESS2 = "千代田区"
            obj.ADDRESS3 = "千代田１－２－３"
            obj.ADDRESS4 = "マンション１０１"
            obj.TEL1 = "03"
            obj.TEL2 = "1234"
            obj.TEL3 = "5678"
            obj.M_TEL1 = "090"
            obj.M_TEL2 = "1234"
            obj.M_TEL3 = "5678"
            obj.E_MAIL = "a@test.example"
            obj.E_MAIL2 = "a@test.example"
            obj.OCCUPATION = 1
            obj.OCCUPATION_TEXT = Util.GetDataName("2", 1)
            ' The current code is copied into the data, so the refilled form already holds the
            ' correct code and 次へ passes the code check.
            obj.WatermarkNo = Session.Item("WaterMarkNo")

            obj.IsBack = True
            Session.Item("EntryData") = obj

            Return Entry()
        End If

    End Function

    ''' <summary>
    ''' Adds one model error per failed rule and never stops early, so a single field can produce
    ''' several messages at once. It changes nothing on obj.
    ''' </summary>
    Private Sub ValidateProc(ByVal obj As EntryData)

        ' These flags stop a second, duplicate postcode message. For example, "12" fails only the
        ' length rule, while "1a3" passes length and then fails the numeric rule.
        Dim zip1OK As Boolean = True
        Dim zip2OK As Boolean = True

        'vaildate

            'KANJI_SEI
            If obj.KANJI_SEI = "" Then
                ModelState.AddModelError("", "姓（漢字）は必須です")
            End If
            ' Length counts string characters: 20 full-width kanji pass and 21 fail.
            If obj.KANJI_SEI.Length > 20 Then
                ModelState.AddModelError("", "姓（漢字）は２０文字以内で入力してください")
            End If
            If Util.IncludeHalfCharacter(obj.KANJI_SEI) Then
                ModelState.AddModelError("", "姓（漢字）に半角文字は使えません")
            End If

            If Util.IncludeZenAlphabet(obj.KANJI_SEI) Then
                ModelState.AddModelError("", "姓（漢字）に全角アルファベットは使えません")
            End If
            If Util.IncludeZenNumeric(obj.KANJI_SEI) Then
                ModelState.AddModelError("", "姓（漢字）に全角数字は使えません")
            End If
            If Util.IncludeSpecialCharacter(obj.KANJI_SEI) Then
                ModelState.AddModelError("", "姓（漢字）に機種依存文字は使えません")
            End If

            'KANJI_MEI
            If obj.KANJI_MEI = "" Then
                ModelState.AddModelError("", "名（漢字）は必須です")
            End If
            If obj.KANJI_MEI.Length > 20 Then
                ModelState.AddModelError("", "名（漢字）は２０文字以内で入力してください")
            End If
            If Util.IncludeHalfCharacter(obj.KANJI_MEI) Then
                ModelState.AddModelError("", "名（漢字）に半角文字は使えません")
            End If

            If Util.IncludeZenAlphabet(obj.KANJI_MEI) Then
                ModelState.AddModelError("", "名（漢字）に全角アルファベットは使えません")
            End If
            If Util.IncludeZenNumeric(obj.KANJI_MEI) Then
                ModelState.AddModelError("", "名（漢字）に全角数字は使えません")
            End If
            If Util.IncludeSpecialCharacter(obj.KANJI_MEI) Then
                ModelState.AddModelError("", "名（漢字）に機種依存文字は使えません")
            End If

            'KANA_SEI
            If obj.KANA_SEI = "" Then
                ModelState.AddModelError("", "姓（カナ）は必須です")
            End If
            If obj.KANA_SEI.Length > 20 Then
                ModelState.AddModelError("", "姓（カナ）は２０文字以内で入力してください")
            End If
            ' An empty kana name fails both the required rule above and whatever Util.IsKatakana
            ' returns for it, so messages can stack for the same field.
            If Util.IsKatakana(obj.KANA_SEI) = False Then
                ModelState.AddModelError("", "姓（カナ）はカタカナで入力してください")
            End If

            'KANA_MEI
            If obj.KANA_MEI = "" Then
                ModelState.AddModelError("", "名（カナ）は必須です")
            End If
            If obj.KANA_MEI.Length > 20 Then
                ModelState.AddModelError("", "名（カナ）は２０文字以内で入力してください")
            End If
            If Util.IsKatakana(obj.KANA_MEI) = False Then
                ModelState.AddModelError("", "名（カナ）はカタカナで入力してください")
            End If

            '生年月日
            If IsDate(obj.BIRTH_DATE_YEAR & "/" & obj.BIRTH_DATE_MONTH & "/" & obj.BIRTH_DATE_DAY) = False Then
                ' The three parts are joined with "/" and checked with IsDate. For example, 1975,
                ' 2 and 30 give "1975/2/30", which is not a real date and is rejected. Confirm
                ' POST relies on this check before it applies CInt to each part.
                ModelState.AddModelError("", "有効な生年月日でありません")
            End If

            '性別
            If obj.GENDER Is Nothing Then
                ModelState.AddModelError("", "性別を選択してください")
            End If

            '郵便番号1
            If obj.ZIP1.Length <> 3 Then
                ModelState.AddModelError("", "郵便番号(前半３桁)は３桁の数字で入力してください")
                ' The numeric check below runs only when the length is right.
                zip1OK = False
            End If
            If zip1OK AndAlso Util.IsNumeric(obj.ZIP1) = False Then
                ModelState.AddModelError("", "郵便番号(前半３桁)は３桁の数字で入力してください")
            End If

            '郵便番号2
            If obj.ZIP2.Length <> 4 Then
                ModelState.AddModelError("", "郵便番号(後半４桁)は４桁の数字で入力してください")
                zip2OK = False
            End If
            If zip2OK AndAlso Util.IsNumeric(obj.ZIP2) = False Then
                ModelState.AddModelError("", "郵便番号(後半４桁)は４桁の数字で入力してください")
            End If

            '住所
            If obj.ADDRESS1 = "" Then
                ModelState.AddModelError("", "都道府県を入力してください")
            End If
            If Util.IncludeHalfCharacter(obj.ADDRESS1) Then
                ModelState.AddModelError("", "都道府県に半角文字は使えません")
            End If
                If Util.IncludeSpecialCharacter(obj.ADDRESS1) Then
                    ModelState.AddModelError("", "都道府県に機種依存文字は使えません")
                End If
                If obj.ADDRESS1.Length > 30 Then
                    ModelState.AddModelError("", "都道府県は３０文字以内で入力してください")
                End If
                If obj.ADDRESS2 = "" Then
                    ModelState.AddModelError("", "市区郡を入力してください")
                End If
                If Util.IncludeHalfCharacter(obj.ADDRESS2) Then
                    ModelState.AddModelError("", "市区郡に半角文字は使えません")
                End If
                If Util.IncludeSpecialCharacter(obj.ADDRESS2) Then
                    ModelState.AddModelError("", "市区郡に機種依存文字は使えません")
                End If
                If obj.ADDRESS2.Length > 30 Then
                    ModelState.AddModelError("", "市区郡は３０文字以内で入力してください")
                End If

                If obj.ADDRESS3 = "" Then
                    ModelState.AddModelError("", "町名・番地を入力してください")
                End If
                If Util.IncludeHalfCharacter(obj.ADDRESS3) Then
                    ModelState.AddModelError("", "町名・番地に半角文字は使えません")
                End If
                If Util.IncludeSpecialCharacter(obj.ADDRESS3) Then
                    ModelState.AddModelError("", "町名・番地に機種依存文字は使えません")
                End If
                If obj.ADDRESS3.Length > 40 Then
                    ModelState.AddModelError("", "町名・番地は４０文字以内で入力してください")
                End If

                ' ADDRESS4 has no required rule, so an empty building name is accepted.
                If Util.IncludeHalfCharacter(obj.ADDRESS4) Then
                    ModelState.AddModelError("", "マンション・アパート名に半角文字は使えません")
                End If
                If Util.IncludeSpecialCharacter(obj.ADDRESS4) Then
                    ModelState.AddModelError("", "マンション・アパート名に機種依存文字は使えません")
                End If
                If obj.ADDRESS4.Length > 40 Then
                    ModelState.AddModelError("", "マンション・アパート名は４０文字以内で入力してください")
                End If

                '自宅電話番号
                If obj.TEL1 = "" AndAlso obj.TEL2 = "" AndAlso obj.TEL3 = "" AndAlso obj.M_TEL1 = "" AndAlso obj.M_TEL2 = "" AndAlso obj.M_TEL3 = "" Then
                    ' At least one of the two phone numbers is needed; each number is checked
                    ' below only if any of its three parts is filled in.
                    ModelState.AddModelError("", "自宅電話番号か携帯電話番号を入力してください")
                End If

                ' Home number: once any part is filled in, all three parts are required. The area
                ' code may have at most 6 characters, the exchange at most 5, and the last part
                ' exactly 4. For example, 03-1234-5678 passes, and 03-1234-567 fails only the
                ' length rule for the last part.
                If obj.TEL1 <> "" OrElse obj.TEL2 <> "" OrElse obj.TEL3 <> "" Then
                    '桁数
                    If obj.TEL1.Length > 6 Then
                        ModelState.AddModelError("", "自宅電話番号（市外局番）は６桁以内で入力してください")
                    End If
                    If obj.TEL2.Length > 5 Then
                        ModelState.AddModelError("", "自宅電話番号（局番）は５桁以内で入力してください")
                    End If
                    If obj.TEL3 <> "" AndAlso obj.TEL3.Length <> 4 Then
                        ModelState.AddModelError("", "自宅電話番号（枝番）は４桁で入力してください")
                    End If
                    '必須
                    If obj.TEL1 = "" Then ModelState.AddModelError("", "自宅電話番号（市外局番）を入力してください")
                    If obj.TEL2 = "" Then ModelState.AddModelError("", "自宅電話番号（局番）を入力してください")
                    If obj.TEL3 = "" Then ModelState.AddModelError("", "自宅電話番号（枝番）を入力してください")
                    '数値
                    If Util.IsNumeric(obj.TEL1) = False Then ModelState.AddModelError("", "自宅電話番号（市外局番）は数字で入力してください")
                    If Util.IsNumeric(obj.TEL2) = False Then ModelState.AddModelError("", "自宅電話番号（局番）は数字で入力してください")
                    If Util.IsNumeric(obj.TEL3) = False Then ModelState.AddModelError("", "自宅電話番号（枝番）は数字で入力してください")
                End If

                '携帯電話番号
                If obj.M_TEL1 <> "" OrElse obj.M_TEL2 <> "" OrElse obj.M_TEL3 <> "" Then
                    '桁数
                    If obj.M_TEL1 <> "" AndAlso obj.M_TEL1.Length <> 3 Then
                        ' Mobile number rules are stricter: exactly 3, 4 and 4 characters. Empty
                        ' parts skip the length rule and are reported by the required rules
                        ' instead.
                        ModelState.AddModelError("", "携帯電話番号（先頭３桁）は３桁で入力してください")
                    End If
                    If obj.M_TEL2 <> "" AndAlso obj.M_TEL2.Length <> 4 Then
                        ModelState.AddModelError("", "携帯電話番号（中央４桁）は４桁で入力してください")
                    End If

                    If obj.M_TEL3 <> "" AndAlso obj.M_TEL3.Length <> 4 Then
                        ModelState.AddModelError("", "携帯電話番号（末尾４桁）は４桁で入力してください")
                    End If
                    '必須
                    If obj.M_TEL1 = "" Then ModelState.AddModelError("", "携帯電話番号（先頭３桁）を入力してください")
                    If obj.M_TEL2 = "" Then ModelState.AddModelError("", "携帯電話番号（中央４桁）を入力してください")
                    If obj.M_TEL3 = "" Then ModelState.AddModelError("", "携帯電話番号（末尾４桁）を入力してください")
                    '数値
                    If Util.IsNumeric(obj.M_TEL1) = False Then ModelState.AddModelError("", "携帯電話番号（先頭３桁）は数字で入力してください")
                    If Util.IsNumeric(obj.M_TEL2) = False Then ModelState.AddModelError("", "携帯電話番号（中央４桁）は数字で入力してください")
                    If Util.IsNumeric(obj.M_TEL3) = False Then ModelState.AddModelError("", "携帯電話番号（末尾４桁）は数字で入力してください")
                End If

                'メール
                'E_MAIL
                If obj.E_MAIL = "" Then
                    ModelState.AddModelError("", "メールアドレスを入力してください")
                End If

                If obj.E_MAIL.Length > 50 Then
                    ModelState.AddModelError("", "メールアドレスは５０文字以内で入力してください")
                End If

                ' The confirmation address is compared only when the format check passes, so a bad
                ' address gets one message, not two. The comparison is exact and case-sensitive.
                If obj.E_MAIL.Length > 0 Then
                    If (Util.IsMail(obj.E_MAIL) = False) Then
                        ModelState.AddModelError("", "正しいメールアドレスを入力してください")
                    ElseIf obj.E_MAIL <> obj.E_MAIL2 Then
                        ModelState.AddModelError("", "メールアドレス（確認）が間違っています")
                    End If
                End If

                ' The occupation choice with value 0 counts as no selection.
                If obj.OCCUPATION = 0 Then
                    ModelState.AddModelError("", "職業を選択してください")
                End If

    End Sub

    ''' <summary>
    ''' Shows the validated data for review. The page ID check means it only shows after a
    ''' successful Entry POST in this session.
    ''' </summary>
    Function Confirm() As ActionResult

        Response.CacheControl = "no-cache"
        ' This keeps the page from being opened directly; PID is set to pageId_Confirm only after
        ' Entry validation passes.
        If (Session.Item(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Confirm) Then
            Return RedirectToAction("Entry", "Home")
        End If

        ' The page ID is set to Confirm only together with saving the entry data, so the object is
        ' expected to be present here.
        Dim entryDataObj As EntryData = TryCast(Session("EntryData"), EntryData)


        ' Each value goes through Util.GetHtmlEncode before the view gets it.
        ViewData.Item("kanji_sei") = Util.GetHtmlEncode(entryDataObj.KANJI_SEI)
        ViewData.Item("kanji_mei") = Util.GetHtmlEncode(entryDataObj.KANJI_MEI)
        ViewData.Item("kana_sei") = Util.GetHtmlEncode(entryDataObj.KANA_SEI)
        ViewData.Item("kana_mei") = Util.GetHtmlEncode(entryDataObj.KANA_MEI)
        ViewData.Item("birth_year") = Util.GetHtmlEncode(entryDataObj.BIRTH_DATE_YEAR)
        ViewData.Item("birth_month") = Util.GetHtmlEncode(entryDataObj.BIRTH_DATE_MONTH)
        ViewData.Item("birth_day") = Util.GetHtmlEncode(entryDataObj.BIRTH_DATE_DAY)
        ViewData.Item("gender") = Util.GetHtmlEncode(entryDataObj.GENDER_TEXT)
        ViewData.Item("zip1") = Util.GetHtmlEncode(entryDataObj.ZIP1)
        ViewData.Item("zip2") = Util.GetHtmlEncode(entryDataObj.ZIP2)
        ViewData.Item("address1") = Util.GetHtmlEncode(entryDataObj.ADDRESS1)
        ViewData.Item("address2") = Util.GetHtmlEncode(entryDataObj.ADDRESS2)
        ViewData.Item("address3") = Util.GetHtmlEncode(entryDataObj.ADDRESS3)
        ViewData.Item("address4") = Util.GetHtmlEncode(entryDataObj.ADDRESS4)
        ' The three parts are joined with hyphens. For example, 03, 1234 and 5678 become
        ' "03-1234-5678", and an empty number shows as "--".
        ViewData.Item("tel") = Util.GetHtmlEncode(entryDataObj.TEL1) & "-" & Util.GetHtmlEncode(entryDataObj.TEL2) & "-" & Util.GetHtmlEncode(entryDataObj.TEL3)
        ViewData.Item("m_tel") = Util.GetHtmlEncode(entryDataObj.M_TEL1) & "-" & Util.GetHtmlEncode(entryDataObj.M_TEL2) & "-" & Util.GetHtmlEncode(entryDataObj.M_TEL3)
        ViewData.Item("e_mail") = Util.GetHtmlEncode(entryDataObj.E_MAIL)
        ViewData.Item("occupation") = Util.GetHtmlEncode(entryDataObj.OCCUPATION_TEXT)
        Return View()
    End Function

    ''' <summary>
    ''' Both buttons from the confirm page post here.
    ''' </summary>
    <HttpPost()> _
    Function Confirm(ByVal collection As FormCollection) As ActionResult
        ' Both buttons need the same step as Confirm GET: a validated entry in this session.
        If (Session.Item(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Confirm) Then
            Return RedirectToAction("Entry", "Home")
        End If
        Dim entryDataObj As EntryData = TryCast(Session("EntryData"), EntryData)

        ' 次へ saves the entry; any other button value is treated as Back.
        If collection("button") = "次へ" Then
            '確認画面での"次へ"

            'データベース更新処理
            Dim connStr As String = Util.GetConnectionString()

            Dim db As New WebFormDBDataContext(connStr)

            Try
                ' The birth date is sent as one yyyyMMdd string. For example, year "1975", month
                ' "1" and day "1" become "1975" & "01" & "01" = "19750101".
                db.insertRequest(entryDataObj.SEQ_ID, entryDataObj.KANJI_SEI, entryDataObj.KANJI_MEI, entryDataObj.KANA_SEI, entryDataObj.KANA_MEI, String.Format("{0:0000}", CInt(entryDataObj.BIRTH_DATE_YEAR)) & String.Format("{0:00}", CInt(entryDataObj.BIRTH_DATE_MONTH)) & String.Format("{0:00}", CInt(entryDataObj.BIRTH_DATE_DAY)), entryDataObj.GENDER, entryDataObj.GENDER_TEXT, entryDataObj.ZIP1, entryDataObj.ZIP2, entryDataObj.ADDRESS1, entryDataObj.ADDRESS2, entryDataObj.ADDRESS3, entryDataObj.ADDRESS4, entryDataObj.TEL1, entryDataObj.TEL2, entryDataObj.TEL3, entryDataObj.M_TEL1, entryDataObj.M_TEL2, entryDataObj.M_TEL3, entryDataObj.E_MAIL, entryDataObj.OCCUPATION, entryDataObj.OCCUPATION_TEXT, entryDataObj.IP_ADDRESS, entryDataObj.SESSION_ID)

                'update
                db.SubmitChanges()
            Catch ex As Exception
                'エラー時はmaintenanceへ
                Return RedirectToAction("Maintenance", "Home")
            End Try

            ' Thankyou accepts only this page ID, and it is set only after the insert and
            ' SubmitChanges both succeed. Any exception goes to Maintenance, which clears the
            ' session.
            Session.Item(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Thankyou
            Return RedirectToAction("Thankyou", "Home")
        Else
            '確認画面での"戻る"
            entryDataObj.IsBack = True

            ' With IsBack set, Entry refills the form. PID pageId_Entry makes a direct Confirm GET
            ' send the user back to Entry.
            Session.Item("EntryData") = entryDataObj
            Session.Item(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Entry

            Return RedirectToAction("Entry", "Home")

        End If

    End Function

    ''' <summary>
    ''' Shows the request number once and then clears the session.
    ''' </summary>
    Function Thankyou() As ActionResult
        Response.CacheControl = "no-cache"
        If (Session.Item(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Thankyou) Then
            Return RedirectToAction("Entry", "Home")
        End If

        Dim entryDataObj As EntryData = TryCast(Session("EntryData"), EntryData)
        ' SEQ_ID is padded to 10 digits; for example, 42 becomes "0000000042".
        ViewData.Item("RequestNo") = String.Format("{0:0000000000}", entryDataObj.SEQ_ID)

        'Sesseionクリア
        Session.Clear()

        Return View()

    End Function


    ''' <summary>
    ''' Reached when the database write fails. It clears the session, so the user starts again with
    ''' a new code and an empty form.
    ''' </summary>
    Function Maintenance() As ActionResult

        'Sesseionクリア
        Session.Clear()
        Return View()

    End Function

    ''' <summary>
    ''' Shows only the error page. The session and its wrong-code count stay as they are.
    ''' </summary>
    Function WatermarkError() As ActionResult

        Return View()

    End Function

    ''' <summary>
    ''' Returns a cryptographically random integer from minValue to maxValue - 1; maxValue itself is
    ''' never returned. Entry GET's call (10000, 99999) therefore gives 10000 to 99998. Rejection
    ''' sampling keeps every value equally likely.
    ''' </summary>
    Private Shared Function GetRandomNumber(ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Dim range As UInteger = CUInt(maxValue - minValue)
        ' limit is the largest multiple of range that fits in UInteger. For range 89999:
        ' 4294967295 Mod 89999 = 35017, so limit = 4294932278 = 89999 × 47722. Every remainder
        ' then occurs exactly 47722 times among the accepted values.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod range)
        Dim buffer(3) As Byte
        Dim value As UInteger
        Using rng As New RNGCryptoServiceProvider()
            ' Values at or above limit are drawn again. Only 35018 of the 2^32 possible values are
            ' rejected, so the loop almost always ends on its first pass.
            Do
                rng.GetBytes(buffer)
                value = BitConverter.ToUInt32(buffer, 0)
            Loop While value >= limit
        End Using
        ' value Mod range is less than range and fits in Integer, so adding minValue gives a
        ' result from minValue to maxValue - 1.
        Return minValue + CInt(value Mod range)
    End Function


End Class
