' Runs an admin screen over request records: a search list with paging kept in the session, a CSV
' export for a date range, a detail view with status history, and a three-step status change
' (input, confirm, commit) that ends on a message box. Every action except Index, MessageBox,
' Maintenance and About first reads AccountInfo from the session and checks its ROLE flags. A
' failed check and each caught database error redirect to Maintenance, which empties the session.
' The status-change steps pass data through the session keys EditSeqId, OldStatus, SelectStatus
' and StatusUpdateData. They also pass a page id under ScreenDefine.sessionID_PID, which the step
' before must set, so they only work in the order Detail post, StatusUpdate, StatusUpdateConfirm.
Imports System.Web
Imports System.Web.Mvc
Imports WebFormManager.Models
Imports System.Text

''' <summary>
''' Exceptions that an action does not catch go to the HandleError filter, which renders the shared
''' Error view when custom errors are on.
''' </summary>
<HandleError()> _
Public Class HomeController
    Inherits System.Web.Mvc.Controller


    Function Index() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' The search form is shown empty here, and the POST overload calls this method again to
    ''' redisplay the form with its errors.
    ''' </summary>
    Function List() As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        ' AndAlso binds tighter than OrElse, so this reads as "no account, or neither Read nor
        ' Write". Having either role is enough to pass.
        If (account_info Is Nothing OrElse _
                Not account_info.ROLE("Read") AndAlso Not account_info.ROLE("Write")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        Return View()
    End Function

    ''' <summary>
    ''' Trims and validates the search fields, works out the page from the session and the pressed
    ''' button, then loads the total count and one page of matching rows.
    ''' </summary>
    <HttpPost()> _
    Function List(ByVal collection As FormCollection) As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse _
                Not account_info.ROLE("Read") AndAlso Not account_info.ROLE("Write")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If


        ' 各検索パラメータの前後の空白は削除する
        collection("seq_id") = collection("seq_id").Trim()
        ' Trimming writes the value back into the collection, so the echoed form values, the
        ' checks and both queries all see the trimmed text.
        collection("kanji_sei") = collection("kanji_sei").Trim()
        collection("kanji_mei") = collection("kanji_mei").Trim()
        collection("kana_sei") = collection("kana_sei").Trim()
        collection("kana_mei") = collection("kana_mei").Trim()
        collection("zip") = collection("zip").Trim()
        collection("email") = collection("email").Trim()
        collection("from_date") = collection("from_date").Trim()
        collection("to_date") = collection("to_date").Trim()

        ' 検索パラメータがあればViewDataに入れ、Viewに引き渡す
        ViewData("seq_id_value") = collection("seq_id")
        ' These are set before validation, so the entered values come back even when the form is
        ' rejected and List() is returned.
        ViewData("kanji_sei_value") = collection("kanji_sei")
        ViewData("kanji_mei_value") = collection("kanji_mei")
        ViewData("kana_sei_value") = collection("kana_sei")
        ViewData("kana_mei_value") = collection("kana_mei")
        ViewData("zip_value") = collection("zip")
        ViewData("email_value") = collection("email")
        ViewData("from_date_value") = collection("from_date")
        ViewData("to_date_value") = collection("to_date")


        ' 検索パラメータチェック

        ' 検索パラメータがない
        If collection("seq_id") = "" AndAlso _
            collection("kanji_sei") = "" AndAlso _
            collection("kanji_mei") = "" AndAlso _
            collection("kana_sei") = "" AndAlso _
            collection("kana_mei") = "" AndAlso _
            collection("zip") = "" AndAlso _
            collection("email") = "" AndAlso _
            collection("from_date") = "" AndAlso _
            collection("to_date") = "" Then
            ' Errors with an empty key are model-level messages. Every check below adds its own
            ' message, so one post can report several problems at once.
            ModelState.AddModelError("", "検索項目を入力してください")
        End If

        ' 開始日付、終了日付どちらかのみ入力の場合はエラー
        If collection("from_date") <> "" AndAlso collection("to_date") = "" Then
            ' A date range needs both ends, because the queries use from_date and to_date as a
            ' pair of bounds.
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")
        ElseIf collection("from_date") = "" AndAlso collection("to_date") <> "" Then
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")
        End If


        ' 申込み番号が数値以外が入っているとSQLエラーになるため、事前チェックする
        If Not Util.IsNumeric(collection("seq_id")) Then
            ModelState.AddModelError("", "申込番号は数字で入力してください")
        End If

        ' 郵便番号数値以外が入っているとSQLエラーになるため、事前チェックする
        If Not Util.IsNumeric(collection("zip")) Then
            ModelState.AddModelError("", "郵便番号は数字７桁で入力してください")
        End If

        ' 日付に数値型以外が入っていると不正であるため
        ' 事前チェックしないとSQLエラーになる
        If collection("from_date") <> "" Then
            If Not IsDate(collection("from_date")) Then
                ModelState.AddModelError("", "開始日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If
        End If

        If collection("to_date") <> "" Then
            If Not IsDate(collection("to_date")) Then
                ModelState.AddModelError("", "終了日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If
        End If

        If Not ModelState.IsValid Then
            ' Calling the GET action keeps this request's ModelState and ViewData, so the List
            ' view shows the messages and the typed values. It also repeats the role check.
            Return List()
        End If


        '*****************************************
        ' 一覧表示
        '*****************************************
        Dim ConnectionString As String = Util.GetConnectionString()
        Dim dc As New WebFormDBDataContext(ConnectionString)
        Dim count As Integer
        Dim model As New DBModelRequestData
        Dim seq_id As Integer = 0
        ' These defaults only matter when a bound is blank, and the query skips a blank bound
        ' anyway through its collection(...) = "" test.
        Dim from_date As DateTime = DateTime.MinValue
        Dim to_date As DateTime = DateTime.MaxValue

        ' 各検索パラメータを設定
        If collection("seq_id") <> "" Then
            ' CInt is reached only after Util.IsNumeric accepted the field and ModelState stayed
            ' valid.
            seq_id = CInt(collection("seq_id"))
        End If
        If collection("from_date") <> "" Then
            from_date = DateTime.Parse(collection("from_date"))
        End If
        If collection("to_date") <> "" Then
            to_date = DateTime.Parse(collection("to_date"))
            ' The end date moves forward one day and the query uses "<", so the whole end day is
            ' included. An end of day D becomes D+1 at 00:00, and a row stamped D at 23:59:59
            ' still matches.
            to_date = to_date.AddDays(1)
        End If

        ' ページ数管理をセッションで行う
        Dim session_current_page As Object
        Dim current_page As Integer
        ' The page number lives in the session across posts; a post with neither paging button
        ' starts again from the first page.
        session_current_page = Session("list_page")

        If session_current_page Is Nothing Then
            current_page = 0
        Else
            ' The session holds the page as an Object. Assigning it to an Integer relies on VB's
            ' implicit conversion.
            current_page = session_current_page
        End If

        ' 前頁が押下された場合、ページカウンタを一つ戻す
        If collection("button") = "前頁" Then
            ' The posted button value must equal these captions exactly. If a button's text
            ' changes in the view, these comparisons must change with it.
            current_page = current_page - 1
        ElseIf collection("button") = "次頁" Then
            ' 次頁が押下された場合、ページカウンタを一つ進める
            current_page = current_page + 1
        Else
            current_page = 0
        End If

        ' The page is stored before the query, so the next Prev or Next post moves on from the
        ' page shown now.
        Session("list_page") = current_page

        ' 一頁表示数取得
        Dim page_size As Integer = Util.GetAppSetting("PageSizeRequestList")

        ' total件数取得
        count = 0

        ' total件数取得
        Try

            ' The count and the page query must keep identical filters, or HasNextPage will
            ' disagree with the rows shown. Text fields match exactly, with no partial match. The
            ' postcode is compared as ZIP1 and ZIP2 joined together, so a search for seven digits
            ' must not contain a hyphen.
            count = (From r In dc.GetTable(Of RequestData)() _
                Where (collection("seq_id") = "" OrElse r.SEQ_ID = seq_id) And _
                          (collection("kanji_sei") = "" OrElse r.SEI_KANJI = collection("kanji_sei")) And _
                          (collection("kanji_mei") = "" OrElse r.MEI_KANJI = collection("kanji_mei")) And _
                          (collection("kana_sei") = "" OrElse r.SEI_KANA = collection("kana_sei")) And _
                          (collection("kana_mei") = "" OrElse r.MEI_KANA = collection("kana_mei")) And _
                          (collection("zip") = "" OrElse (r.ZIP1 & r.ZIP2) = collection("zip")) And _
                          (collection("email") = "" OrElse r.E_MAIL = collection("email")) And _
                          (collection("from_date") = "" OrElse r.REQUEST_DATE >= from_date) And _
                          (collection("to_date") = "" OrElse r.REQUEST_DATE < to_date) _
                    Select r).Count()


            ' Requestデータ取得
            model.RequestData = (From r In dc.GetTable(Of RequestData)() _
                Where (collection("seq_id") = "" OrElse r.SEQ_ID = seq_id) And _
                          (collection("kanji_sei") = "" OrElse r.SEI_KANJI = collection("kanji_sei")) And _
                          (collection("kanji_mei") = "" OrElse r.MEI_KANJI = collection("kanji_mei")) And _
                          (collection("kana_sei") = "" OrElse r.SEI_KANA = collection("kana_sei")) And _
                          (collection("kana_mei") = "" OrElse r.MEI_KANA = collection("kana_mei")) And _
                          (collection("zip") = "" OrElse (r.ZIP1 & r.ZIP2) = collection("zip")) And _
                          (collection("email") = "" OrElse r.E_MAIL = collection("email")) And _
                          (collection("from_date") = "" OrElse r.REQUEST_DATE >= from_date) And _
                          (collection("to_date") = "" OrElse r.REQUEST_DATE < to_date) _
                    Select r).Skip(current_page * page_size).Take(page_size)

        Catch ex As Exception
            ' Any failure in the count or page query sends the user to Maintenance, which clears
            ' the whole session, including the login.
            Return RedirectToAction("Maintenance", "Home")
        End Try


        '*****************************************
        ' ページング制御
        '*****************************************
        model.CurrentPage = current_page

        ' Only the first page, number 0, has no previous page.
        If current_page = 0 Then
            ' 戻りページの有無
            model.HasPrevPage = False
        Else
            model.HasPrevPage = True
        End If

        ' A next page exists while rows remain past this page: with page_size 20, current_page 1 and
        ' count 45, 40 < 45 gives True; with count 40 it gives False.
        If (((current_page * page_size) + page_size) < count) Then
            ' 次頁の有無
            model.HasNextPage = True
        Else
            model.HasNextPage = False
        End If

        ' The model carries the page rows together with CurrentPage, HasPrevPage and HasNextPage
        ' for the paging buttons.
        Return View(model)
    End Function

    ''' <summary>
    ''' Builds six dropdowns for a from and to date. Each one preselects the value the POST last
    ''' saved in the session, so the choices survive a rejected post.
    ''' </summary>
    Function Download() As ActionResult
        ' 権限チェック
        ' CSVダウンログ権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse Not account_info.ROLE("CSV Download")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' From年
        Dim ItemsFromYears As New List(Of SelectListItem)
        ' The dash placeholder comes first, and the POST treats it as "not chosen".
        ItemsFromYears.Add(New SelectListItem() With {.Text = "----", .Value = "----"})
        ' The loop is inclusive, so the list runs from 1990 through the server's current year.
        For i As Integer = 1990 To DateTime.Now.Year
            ItemsFromYears.Add(New SelectListItem() With {.Text = i.ToString(), .Value = i.ToString()})
        Next
        Dim SelectorFromYear As SelectList
        If Not Session("DownloadFromYear") Is Nothing Then
            SelectorFromYear = New SelectList(ItemsFromYears, "Value", "Text", Session("DownloadFromYear"))
        Else
            SelectorFromYear = New SelectList(ItemsFromYears, "Value", "Text")
        End If
        ' To年
        Dim ItemsToYears As New List(Of SelectListItem)
        ItemsToYears.Add(New SelectListItem() With {.Text = "----", .Value = "----"})
        For i As Integer = 1990 To DateTime.Now.Year
            ItemsToYears.Add(New SelectListItem() With {.Text = i.ToString(), .Value = i.ToString()})
        Next
        Dim SelectorToYear As SelectList
        If Not Session("DownloadToYear") Is Nothing Then
            SelectorToYear = New SelectList(ItemsToYears, "Value", "Text", Session("DownloadToYear"))
        Else
            SelectorToYear = New SelectList(ItemsToYears, "Value", "Text")
        End If

        ' From月
        Dim ItemsFromMonths As New List(Of SelectListItem)
        ItemsFromMonths.Add(New SelectListItem() With {.Text = "--", .Value = "--"})
        For i As Integer = 1 To 12
            ' "{0:00}" pads to two digits, so 3 becomes "03". The POST joins these values into
            ' year/month/day strings and into the file name.
            ItemsFromMonths.Add(New SelectListItem() With {.Text = String.Format("{0:00}", i), .Value = String.Format("{0:00}", i)})
        Next
        Dim SelectorFromMonth As SelectList
        If Not Session("DownloadFromMonth") Is Nothing Then
            SelectorFromMonth = New SelectList(ItemsFromMonths, "Value", "Text", Session("DownloadFromMonth"))
        Else
            SelectorFromMonth = New SelectList(ItemsFromMonths, "Value", "Text")
        End If
        ' To月
        Dim ItemsToMonths As New List(Of SelectListItem)
        ItemsToMonths.Add(New SelectListItem() With {.Text = "--", .Value = "--"})
        For i As Integer = 1 To 12
            ItemsToMonths.Add(New SelectListItem() With {.Text = String.Format("{0:00}", i), .Value = String.Format("{0:00}", i)})
        Next
        Dim SelectorToMonth As SelectList
        If Not Session("DownloadToMonth") Is Nothing Then
            SelectorToMonth = New SelectList(ItemsToMonths, "Value", "Text", Session("DownloadToMonth"))
        Else
            SelectorToMonth = New SelectList(ItemsToMonths, "Value", "Text")
        End If

        ' From日
        Dim ItemsFromDays As New List(Of SelectListItem)
        ItemsFromDays.Add(New SelectListItem() With {.Text = "--", .Value = "--"})
        ' Every month offers days 01 to 31. Impossible pairs, such as month 02 with day 31, are
        ' rejected by the IsDate check in the POST.
        For i As Integer = 1 To 31
            ItemsFromDays.Add(New SelectListItem() With {.Text = String.Format("{0:00}", i), .Value = String.Format("{0:00}", i)})
        Next
        Dim SelectorFromDay As SelectList
        If Not Session("DownloadFromDay") Is Nothing Then
            SelectorFromDay = New SelectList(ItemsFromDays, "Value", "Text", Session("DownloadFromDay"))
        Else
            SelectorFromDay = New SelectList(ItemsFromDays, "Value", "Text")
        End If
        ' To日
        Dim ItemsToDays As New List(Of SelectListItem)
        ItemsToDays.Add(New SelectListItem() With {.Text = "--", .Value = "--"})
        For i As Integer = 1 To 31
            ItemsToDays.Add(New SelectListItem() With {.Text = String.Format("{0:00}", i), .Value = String.Format("{0:00}", i)})
        Next
        Dim SelectorToDay As SelectList
        If Not Session("DownloadToDay") Is Nothing Then
            SelectorToDay = New SelectList(ItemsToDays, "Value", "Text", Session("DownloadToDay"))
        Else
            SelectorToDay = New SelectList(ItemsToDays, "Value", "Text")
        End If


        ' These ViewData keys match the form field names that the POST reads from the collection.
        ViewData("FromYear") = SelectorFromYear
        ViewData("FromMonth") = SelectorFromMonth
        ViewData("FromDay") = SelectorFromDay
        ViewData("ToYear") = SelectorToYear
        ViewData("ToMonth") = SelectorToMonth
        ViewData("ToDay") = SelectorToDay

        Return View()
    End Function

    ''' <summary>
    ''' Checks the chosen range, writes every record in it as CSV straight into the response, and
    ''' then records the download in a log.
    ''' </summary>
    <HttpPost()> _
    Function Download(ByVal collection As FormCollection) As ActionResult
        ' 権限チェック
        ' CSVダウンロード権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse _
                Not account_info.ROLE("CSV Download")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If


        ' 各パラメータ
        Dim from_year As String = collection("FromYear")
        Dim from_month As String = collection("FromMonth")
        Dim from_day As String = collection("FromDay")
        Dim to_year As String = collection("ToYear")
        Dim to_month As String = collection("ToMonth")
        Dim to_day As String = collection("ToDay")

        ' The choices are saved before validation, so Download() redisplays even a rejected
        ' selection.
        Session("DownloadFromYear") = from_year
        Session("DownloadFromMonth") = from_month
        Session("DownloadFromDay") = from_day
        Session("DownloadToYear") = to_year
        Session("DownloadToMonth") = to_month
        Session("DownloadToDay") = to_day


        ' 入力チェック
        If from_year = "----" OrElse from_month = "--" OrElse from_day = "--" OrElse to_year = "----" OrElse to_month = "--" OrElse to_day = "--" Then
            ModelState.AddModelError("", "日付を選択してください")
        End If
        ' The parts are joined with "/" and tested as a date. Month 02 with day 31 fails here even
        ' though each part is a valid list entry.
        If Not IsDate(from_year & "/" & from_month & "/" & from_day) Then
            ModelState.AddModelError("", "開始日付が有効ではありません")
        End If
        If Not IsDate(to_year & "/" & to_month & "/" & to_day) Then
            ModelState.AddModelError("", "終了日付が有効ではありません")
        End If
        If Not ModelState.IsValid Then
            ' The GET action is rerun to rebuild the six dropdowns, and this request's ModelState
            ' errors are still shown.
            Return Download()
        End If


        '*****************************************
        ' CSVダウンロード処理
        '*****************************************
        Dim ConnectionString As String
        Dim dc As WebFormDBDataContext
        Dim count As Integer
        Dim model As DBModelRequestData = New DBModelRequestData
        Dim from_date As DateTime
        Dim to_date As DateTime

        ConnectionString = Util.GetConnectionString()
        dc = New WebFormDBDataContext(ConnectionString)

        from_date = DateTime.Parse(from_year & "/" & from_month & "/" & from_day)
        to_date = DateTime.Parse(to_year & "/" & to_month & "/" & to_day)
        ' The upper bound is exclusive after adding one day, so choosing the same from and to day
        ' exports that whole day.
        to_date = to_date.AddDays(1)

        ' 該当レコードの取得
        Try
            ' There is no paging here: every record in the range is exported.
            model.RequestData = (From r In dc.GetTable(Of RequestData)() _
                 Where r.REQUEST_DATE >= from_date AndAlso _
                       r.REQUEST_DATE < to_date)
        Catch ex As Exception
            Return RedirectToAction("Maintenance", "Home")
        End Try

        ' This count is the row count written to the download log.
        count = model.RequestData.Count()

        ' CSVデータ生成

        Response.ContentType = "application/octet-stream"
        ' The octet-stream type and the attachment header make the browser save the body as a file
        ' named after the chosen digits, in the form WebForm_yyyyMMdd_yyyyMMdd.csv.
        Response.AddHeader("Content-Disposition", "attachment; filename=" & HttpUtility.UrlEncode("WebForm_" & from_year & from_month & from_day & "_" & to_year & to_month & to_day & ".csv"))
        Dim csv_data As StringBuilder = New StringBuilder()
        ' An empty range writes the text "No Data" instead of an empty file.
        If model.RequestData.Count() = 0 Then
            csv_data.Append("No Data")
        Else
            ' Each record becomes one line with no header row. The columns follow the order of the
            ' appends, and the line ends with CRLF after the request timestamp. The birth date is
            ' cut from positions 0, 4 and 6 of BIRTH_DATE, so it expects at least eight characters
            ' laid out as year, month and day.
            For Each data As RequestData In model.RequestData
                ' 申込番号
                csv_data.Append(data.SEQ_ID & ",")
                ' 漢字氏
                csv_data.Append(data.SEI_KANJI & ",")
                ' 漢字名
                csv_data.Append(data.MEI_KANJI & ",")
                ' カナ氏
                csv_data.Append(data.SEI_KANA & ",")
                ' カナ名
                csv_data.Append(data.MEI_KANA & ",")
                ' 生年月日
                csv_data.Append(String.Format("{0:0000}/{1:00}/{2:00}", data.BIRTH_DATE.Substring(0, 4), data.BIRTH_DATE.Substring(4, 2), data.BIRTH_DATE.Substring(6, 2)) & ",")
                ' 性別
                csv_data.Append(data.GENDER_TEXT & ",")
                ' 郵便番号
                csv_data.Append(data.ZIP1 & "-" & data.ZIP2 & ",")
                ' 住所1
                csv_data.Append(data.ADDRESS1 & ",")
                ' 住所2
                csv_data.Append(data.ADDRESS2 & ",")
                ' 住所3
                csv_data.Append(data.ADDRESS3 & ",")
                ' 住所3(方書)
                csv_data.Append(data.ADDRESS4 & ",")
                ' TEL1-TEL2-TEL3
                csv_data.Append(data.TEL1 & "-" & data.TEL2 & "-" & data.TEL3 & ",")
                ' 携帯TEL1-TEL2-TEL3
                csv_data.Append(data.M_TEL1 & "-" & data.M_TEL2 & "-" & data.M_TEL3 & ",")
                ' メールアドレス
                csv_data.Append(data.E_MAIL & ",")
                ' 職業
                csv_data.Append(data.OCCUPATION_TEXT & ",")
                ' Requestデータ登録年月日
                csv_data.Append(data.REQUEST_DATE.ToString("yyyy/MM/dd HH:mm:ss") & vbCrLf)
            Next
        End If
        ' The body is written directly to the response, which is why the action ends with
        ' EmptyResult rather than a view.
        Response.Write(csv_data.ToString())

        ' ダウンロードログの記録
        Try
            ' The log row holds the operator, the same encoded file name, the record count, the
            ' client address and the session id.
            dc.insertDownloadLog( _
                account_info.OPERATOR_ID, _
                HttpUtility.UrlEncode("WebForm_" & from_year & from_month & from_day & "_" & to_year & to_month & to_day & ".csv"), _
                count, _
                Web.HttpContext.Current.Request.UserHostAddress, _
                Session.SessionID)
        Catch ex As Exception
            Return RedirectToAction("Maintenance", "Home")
        End Try

        ' EmptyResult adds nothing, so the response is only the CSV already written.
        Return New EmptyResult()
    End Function

    ''' <summary>
    ''' Shows one record and its status history. It also stores the record id and current status in
    ''' the session for the status-change steps.
    ''' </summary>
    Function Detail(ByVal id As String) As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse _
                Not account_info.ROLE("Read") AndAlso Not account_info.ROLE("Write")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If


        ' 詳細パラメータはid
        Dim ConnectionString As String = Util.GetConnectionString()
        Dim dc As New WebFormDBDataContext(ConnectionString)
        Dim ret As IQueryable(Of CommentData)
        Dim data As RequestData = New RequestData

        ' Requestデータ取得
        Try
            ' CDbl on a non-numeric id, or First() with no matching row, throws inside this Try,
            ' and the user ends up on Maintenance.
            data = ( _
                From r In dc.GetTable(Of RequestData)() _
                Where r.SEQ_ID = CDbl(id) _
                ).First()
        Catch ex As Exception
            Return RedirectToAction("Maintenance", "Home")
        End Try

        ViewData("seq_id") = data.SEQ_ID
        ViewData("status") = data.STATUS_TEXT
        ViewData("kanji_name") = data.SEI_KANJI & " " & data.MEI_KANJI
        ViewData("kana_name") = data.SEI_KANA & " " & data.MEI_KANA
        ' As in the CSV, BIRTH_DATE is split by position into year, month and day separated by
        ' slashes.
        ViewData("birthdate") = String.Format("{0:0000}/{1:00}/{2:00}", data.BIRTH_DATE.Substring(0, 4), data.BIRTH_DATE.Substring(4, 2), data.BIRTH_DATE.Substring(6, 2))
        ViewData("gender") = data.GENDER_TEXT
        ViewData("zip") = data.ZIP1 & "-" & data.ZIP2
        ' The four address parts are joined with no separator.
        ViewData("address") = data.ADDRESS1 & data.ADDRESS2 & data.ADDRESS3 & data.ADDRESS4
        ViewData("tel") = data.TEL1 & "-" & data.TEL2 & "-" & data.TEL3
        ViewData("m_tel") = data.M_TEL1 & "-" & data.M_TEL2 & "-" & data.M_TEL3
        ViewData("email") = data.E_MAIL
        ViewData("occupation") = data.OCCUPATION_TEXT
        ViewData("request_date") = data.REQUEST_DATE.ToString("yyyy/MM/dd HH:mm:ss")
        ViewData("ip_address") = data.IP_ADDRESS
        ViewData("session_id") = data.SESSION_ID


        ' コメントデータ取得
        ret = _
             From r In dc.GetTable(Of StatusHistory)() _
             Where r.SEQ_ID = data.SEQ_ID _
             Select New CommentData With { _
                .SEQ_ID = r.SEQ_ID, _
                .OLD_STATUS = r.OLD_STATUS, _
                .OLD_STATUS_TEXT = r.OLD_STATUS_TEXT, _
                .NEW_STATUS = r.NEW_STATUS, _
                .NEW_STATUS_TEXT = r.NEW_STATUS_TEXT, _
                .COMMENT = r.COMMENT, _
                .CREATE_DATE = r.CREATE_DATE, _
                .OPERATOR_ID = r.OPERATOR_ID _
                }

        ' EditSeqId keeps the id as the string received in the route. OldStatus becomes the
        ' "before" value of a later status change.
        Session("EditSeqId") = id
        Session("OldStatus") = data.STATUS

        ' The history rows are the view's model, while the record's own fields travel in ViewData.
        Return View(ret)
    End Function

    ''' <summary>
    ''' Routes the buttons on the detail page. A user with only Read passes this check, but
    ''' StatusUpdate requires Write and sends them to Maintenance.
    ''' </summary>
    <HttpPost()> _
    Function Detail(ByVal id As String, ByVal collection As FormCollection) As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse _
                Not account_info.ROLE("Read") AndAlso Not account_info.ROLE("Write")) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        If collection("button") = "ステータス更新" Then
            ' This page id is what lets StatusUpdate open. A direct visit to that URL, without
            ' this step, fails its page-id check.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Home_StatusUpdate
            Return RedirectToAction("StatusUpdate", "Home")
        End If

        If collection("button") = "戻る" Then
            Return RedirectToAction("List", "Home")
        End If

        ' Any other button, or none, also returns to the list.
        Return RedirectToAction("List", "Home")
    End Function

    ''' <summary>
    ''' Shows the status-change form. The form is empty on the first visit, and is filled from
    ''' StatusUpdateData when the user comes back from the confirm screen.
    ''' </summary>
    Function StatusUpdate() As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse (Not account_info.ROLE("Write"))) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' PIDチェック
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Home_StatusUpdate Then
            ' The page id must be the one set by the Detail post or by the confirm screen's back
            ' button. Any other value counts as an out-of-order visit.
            Return RedirectToAction("Maintenance", "Home")
        End If

        Dim sud As StatusUpdateData = TryCast(Session("StatusUpdateData"), StatusUpdateData)

        ' With no pending StatusUpdateData, the selection is the status last posted (SelectStatus)
        ' if there is one, otherwise the record's current status.
        If sud Is Nothing Then
            ViewData("seq_id") = Session("EditSeqId")

            Dim Items As New List(Of SelectListItem)
            ' The same code "3" is passed to Util.GetDataName on the confirm screens, so the list
            ' entries and the displayed names come from one set.
            Util.AddListItem(Items, "3")

            ' ステータス
            Dim SelectList As SelectList
            If Session("SelectStatus") Is Nothing Then
                SelectList = New SelectList(Items, "Value", "Text", Session("OldStatus"))
            Else
                SelectList = New SelectList(Items, "Value", "Text", Session("SelectStatus"))
            End If
            ViewData("status") = SelectList
        Else
            ViewData("seq_id") = Session("EditSeqId")

            Dim Items As New List(Of SelectListItem)
            Util.AddListItem(Items, "3")

            ' ステータス
            ViewData("status") = New SelectList(Items, "Value", "Text", sud.NEW_STATUS)
            ' When returning from confirm, both the chosen status and the typed comment are
            ' restored.
            ViewData("comment") = sud.COMMENT
        End If


        Return View()
    End Function

    ''' <summary>
    ''' Validates the comment, stores the pending change in the session and moves the page id on to
    ''' the confirm step.
    ''' </summary>
    <HttpPost()> _
    Function StatusUpdate(ByVal collection As FormCollection) As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse (Not account_info.ROLE("Write"))) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' PIDチェック
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Home_StatusUpdate Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        If collection("button") = "戻る" Then
            ' Going back clears the selection, the pending change and the page id. Reaching this
            ' form again requires a new Detail post.
            Session("SelectStatus") = Nothing
            Session("StatusUpdateData") = Nothing
            Session(ScreenDefine.sessionID_PID) = Nothing
            Return RedirectToAction("Detail", "Home", New With {.id = Session("EditSeqId")})
        End If

        ' The selection is saved before validation, so a rejected post keeps the chosen status.
        Session("SelectStatus") = collection("status")

        If collection("comment") = "" Then
            ModelState.AddModelError("", "コメントは必須です")
        End If

        ' The limit is inclusive: 256 characters pass and 257 are rejected.
        If collection("comment").Length > 256 Then
            ModelState.AddModelError("", "コメントは２５６文字までです")
        End If

        If Util.IncludeSpecialCharacter(collection("comment")) Then
            ModelState.AddModelError("", "コメントに機種依存文字は使えません")
        End If

        If Not ModelState.IsValid Then
            ' The GET action is rerun to rebuild the status list, and this request's errors are
            ' still shown.
            Return StatusUpdate()
        End If

        Dim sud As StatusUpdateData = New StatusUpdateData
        sud.SEQ_ID = Session("EditSeqId")
        sud.OLD_STATUS = Session("OldStatus")
        sud.NEW_STATUS = collection("status")
        sud.COMMENT = collection("comment")
        ' The confirm actions read the pending change only from this session object.
        Session("StatusUpdateData") = sud

        Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Home_StatusUpdateConfirm
        Return RedirectToAction("StatusUpdateConfirm", "Home")
    End Function

    ''' <summary>
    ''' Shows the old and new status by name, with the comment, for the user to check before saving.
    ''' </summary>
    Function StatusUpdateConfirm() As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse (Not account_info.ROLE("Write"))) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' PIDチェック
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Home_StatusUpdateConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' StatusUpdateData is present here, because the only code that sets this page id also
        ' stores it.
        Dim sud As StatusUpdateData = TryCast(Session("StatusUpdateData"), StatusUpdateData)
        ViewData("seq_id") = sud.SEQ_ID
        ' The status codes are turned into display names with the same code "3" used to build the
        ' list.
        ViewData("old_status") = Util.GetDataName("3", sud.OLD_STATUS)
        ViewData("new_status") = Util.GetDataName("3", sud.NEW_STATUS)
        ViewData("comment") = sud.COMMENT

        Return View()
    End Function

    ''' <summary>
    ''' Saves the pending change and its history entry in one transaction, then clears the flow
    ''' state and shows a completion message.
    ''' </summary>
    <HttpPost()> _
    Function StatusUpdateConfirm(ByVal collection As FormCollection) As ActionResult
        ' 権限チェック
        ' 参照・更新権限のチェック
        Dim account_info As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)

        If (account_info Is Nothing OrElse (Not account_info.ROLE("Write"))) Then
            'メンテナンスモード
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' PIDチェック
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_Home_StatusUpdateConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        Dim sud As StatusUpdateData = TryCast(Session("StatusUpdateData"), StatusUpdateData)

        ' Going back keeps StatusUpdateData, so the GET form opens with the pending status and
        ' comment filled in.
        If collection("button") = "戻る" Then
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_Home_StatusUpdate
            Return RedirectToAction("StatusUpdate", "Home")
        End If

        Dim ConnectionString As String
        Dim dc As WebFormDBDataContext
        Dim Old_Status_Text As String
        Dim New_Status_Text As String

        ConnectionString = Util.GetConnectionString()
        dc = New WebFormDBDataContext(ConnectionString)

        ' The display texts are looked up before the transaction starts, and both the record and
        ' the history row get them.
        Old_Status_Text = Util.GetDataName("3", sud.OLD_STATUS)
        New_Status_Text = Util.GetDataName("3", sud.NEW_STATUS)

        ' トランザクション処理開始
        Using tc = New Transactions.TransactionScope
            ' Complete runs only after the update, the history insert and SubmitChanges all
            ' succeed. Leaving the Using block without it, including through the Return in Catch,
            ' rolls everything back.
            Try
                ' requestテーブル更新
                dc.updateStatus(sud.SEQ_ID, sud.NEW_STATUS, New_Status_Text)

                ' statusHistoryテーブル登録
                dc.insertStatusHistory(sud.SEQ_ID, sud.OLD_STATUS, Old_Status_Text, sud.NEW_STATUS, New_Status_Text, sud.COMMENT, account_info.OPERATOR_ID)

                dc.SubmitChanges()

                ' コミット
                tc.Complete()
            Catch ex As Exception
                Return RedirectToAction("Maintenance", "Home")
            End Try
        End Using

        ' The message travels through the session because the redirect starts a new request.
        Session("MessageBoxTitle") = "ステータス更新完了"
        Session("MessageBoxMessage") = "ステータス更新が完了しました"
        Session("StatusUpdateData") = Nothing
        Session("SelectStatus") = Nothing
        ' Clearing the page id ends the flow, so the confirm screen cannot be posted a second
        ' time.
        Session(ScreenDefine.sessionID_PID) = Nothing
        Return RedirectToAction("MessageBox", "Home")
    End Function


    Function MessageBox() As ActionResult
        ' These values are whatever the last completed action stored. MessageBox itself checks no
        ' role.
        ViewData("MessageBoxTitle") = Session("MessageBoxTitle")
        ViewData("MessageBoxMessage") = Session("MessageBoxMessage")
        Return View()
    End Function

    <HttpPost()> _
    Function MessageBox(ByVal collection As FormCollection) As ActionResult
        ' The message is cleared once it is acknowledged, and the user goes back to the list.
        Session("MessageBoxTitle") = Nothing
        Session("MessageBoxMessage") = Nothing
        Return RedirectToAction("List", "Home")
    End Function


    ' 暫定処置(メンテナンスモード遷移)
    Function Maintenance() As ActionResult
        ' ログアウト処理
        Session.Clear()

        ' Every failed role check, page-id check and caught database error leads here, so the
        ' account, paging, download choices and any pending status change are gone by the time
        ' this view shows.
        Return View()
    End Function

    Function About() As ActionResult
        Return View()
    End Function
End Class
