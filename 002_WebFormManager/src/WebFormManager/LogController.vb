' Two pairs of actions let a user holding the "User Manager" role search the login log and the
' download log by operator ID and date range, one page at a time. Each GET action checks the role
' and shows an empty form; each POST action trims the inputs, echoes them back through ViewData,
' validates them, then queries the matching table through WebFormDBDataContext. The current page
' number for each log is kept in its own session key, so Previous/Next submits step from the page
' last shown. Both POST actions send any query error to the Home maintenance page.
Imports System.Data.OleDb
Imports System.Web.Mvc
Imports System.Web.Mvc.Html

Public Class LogController
    Inherits System.Web.Mvc.Controller

    ' GET: /Log/LogMain
    Function LogMain() As ActionResult
        ' The role check repeats at the top of every action, so each URL is protected on its own;
        ' a missing session or a missing role sends the user to the Home maintenance page.
        Dim account As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        Return View()
    End Function

    ' GET: /Log/LoginLog
    Function LoginLog() As ActionResult
        Dim account As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        Return View()
    End Function

    ' POST: /Log/LoginLog
    <HttpPost()> _
    Function LoginLog(ByVal collection As FormCollection) As ActionResult
        ' check session
        Dim account As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' Parse fields
        collection("operator_id") = collection("operator_id").Trim
        ' The trimmed values are written back into the collection, so every later check and both
        ' queries see the trimmed text. Input that is only spaces becomes "" and counts as blank.
        collection("from_log_date") = collection("from_log_date").Trim
        collection("to_log_date") = collection("to_log_date").Trim
        ' These ViewData entries refill the form fields, both when validation fails and on the
        ' results page.
        ViewData("operator_id_value") = collection("operator_id")
        ViewData("from_log_date_value") = collection("from_log_date")
        ViewData("to_log_date_value") = collection("to_log_date")

        ' Validate
        ' If application not valid, show form
        If collection("operator_id") = "" AndAlso collection("from_log_date") = "" AndAlso collection("to_log_date") = "" Then
            ' Every failed rule adds its own model-level error, with an empty key, and no rule
            ' stops the others from running. One submit can therefore report several messages. An
            ' operator ID alone is a valid search, but a date range must have both ends.
            ModelState.AddModelError("", "検索条件を入力してください")
        End If
        If collection("from_log_date") <> "" AndAlso collection("to_log_date") = "" Then
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")
        End If
        If collection("from_log_date") = "" AndAlso collection("to_log_date") <> "" Then
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")

        End If
        ' IsDate and the DateTime.Parse calls below both follow the current culture. A value that
        ' passes this check is therefore expected to parse without error later.
        If (collection("from_log_date") <> "") Then
            If Not IsDate(collection("from_log_date")) Then
                ModelState.AddModelError("", "開始日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If

        End If
        If (collection("to_log_date") <> "") Then
            If Not IsDate(collection("to_log_date")) Then
                ModelState.AddModelError("", "終了日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If
        End If

        ' Calling the GET action re-runs the role check and returns the plain view. ModelState and
        ' ViewData still hold the errors and the entered values, so the form shows both.
        If Not ModelState.IsValid Then
            Return LoginLog()
        End If


        ' Search login logs
        Dim connectionString = Util.GetConnectionString
        Dim db As New WebFormDBDataContext(connectionString)
        Dim viewModel As New Models.DBModelLoginLog
        ' MinValue and MaxValue are only placeholders. Because of the validation above, the query
        ' uses a date only when its field is non-blank.
        Dim fromLogDate As DateTime = DateTime.MinValue
        If (collection("from_log_date") <> "") Then
            fromLogDate = DateTime.Parse(collection("from_log_date"))
        End If
        Dim toLogDate As DateTime = DateTime.MaxValue
        If (collection("to_log_date") <> "") Then
            ' One day is added so the end date covers its whole day. A to date of the 10th becomes
            ' 00:00 on the 11th, and entries at exactly that instant do not match because the test
            ' is <.
            toLogDate = DateTime.Parse(collection("to_log_date")).AddDays(1)
        End If

        ' The page number lives in the session; a submit with any button other than the previous or
        ' next page button runs the search from the first page.
        Dim nowPage As Integer = If(Session("login_log_page"), 0)
        ' The page number changes only after validation passes. For example, a stored page of 2
        ' with Next becomes 3, and a new search resets it to 0.
        If collection("button") = "前頁" Then
            nowPage -= 1
        ElseIf collection("button") = "次頁" Then
            nowPage += 1
        Else
            nowPage = 0
        End If
        Session("login_log_page") = nowPage


        ' The page size comes from application settings and is assigned to an Integer, so the
        ' setting must hold a whole number.
        Dim pageSize As Integer = Util.GetAppSetting("PageSizeLoginLogList")
        Dim totalRecord = 0
        Try

            ' The count and the page query use identical filters. If one is changed without the
            ' other, the Next-page flag will not match the rows shown. A blank field turns its
            ' clause into True, and Contains matches the operator ID anywhere in the stored ID.
            totalRecord = (From r As LoginLog In db.GetTable(Of LoginLog)() _
                            Where (collection("operator_id") = "" OrElse r.OPERATOR_ID.Contains(collection("operator_id"))) _
                            AndAlso (collection("from_log_date") = "" OrElse r.LOGIN_DATE >= fromLogDate) _
                            AndAlso (collection("to_log_date") = "" OrElse r.LOGIN_DATE < toLogDate) _
                            Select r).Count
            ' Newest entries come first. With a page size of 20 and page 2, Skip(40).Take(20)
            ' gives rows 41 to 60 of the sorted result. The result is a query that the view
            ' enumerates.
            viewModel.LoginLog = (From r As LoginLog In db.GetTable(Of LoginLog)() _
                            Where (collection("operator_id") = "" OrElse r.OPERATOR_ID.Contains(collection("operator_id"))) _
                            AndAlso (collection("from_log_date") = "" OrElse r.LOGIN_DATE >= fromLogDate) _
                            AndAlso (collection("to_log_date") = "" OrElse r.LOGIN_DATE < toLogDate) _
                            Order By r.LOGIN_DATE Descending).Skip(nowPage * pageSize).Take(pageSize)

        Catch ex As Exception
            ' Any exception raised in the try block is not shown to the user; the request goes to
            ' the maintenance page instead.
            Return RedirectToAction("Maintenance", "Home")

        End Try

        ' Assign view model
        viewModel.CurrentPage = nowPage
        If nowPage = 0 Then
            viewModel.HasPrevPage = False
        Else
            viewModel.HasPrevPage = True
        End If
        ' A next page exists only if rows remain past the current page. With a page size of 20,
        ' page 2 and 60 matching rows, 40 + 20 < 60 is false. With 61 rows it is true.
        If nowPage * pageSize + pageSize < totalRecord Then
            viewModel.HasNextPage = True
        Else
            viewModel.HasNextPage = False
        End If
        Return View(viewModel)
    End Function


    ' GET: /Log/DownloadLog
    Function DownloadLog() As ActionResult
        Dim account As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        Return View()
    End Function

    ' POST: /Log/DownloadLog
    <HttpPost()> _
    Function DownloadLog(ByVal collection As FormCollection) As ActionResult
        ' check session
        Dim account As AccountInfo = TryCast(Session("AccountInfo"), AccountInfo)
        ' The download-log actions apply the same role check and the same validation rules as the
        ' login-log actions, but they filter on the DOWNLOAD_DATE column.
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' Parse fields
        collection("operator_id") = collection("operator_id").Trim
        collection("from_log_date") = collection("from_log_date").Trim
        collection("to_log_date") = collection("to_log_date").Trim
        ViewData("operator_id_value") = collection("operator_id")
        ViewData("from_log_date_value") = collection("from_log_date")
        ViewData("to_log_date_value") = collection("to_log_date")

        ' Validate
        ' If application not valid, show form
        If collection("operator_id") = "" AndAlso collection("from_log_date") = "" AndAlso collection("to_log_date") = "" Then
            ModelState.AddModelError("", "検索条件を入力してください")
        End If
        If collection("from_log_date") <> "" AndAlso collection("to_log_date") = "" Then
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")
        End If
        If collection("from_log_date") = "" AndAlso collection("to_log_date") <> "" Then
            ModelState.AddModelError("", "開始日付と終了日付は両方とも入力してください")

        End If
        If (collection("from_log_date") <> "") Then
            If Not IsDate(collection("from_log_date")) Then
                ModelState.AddModelError("", "開始日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If

        End If
        If (collection("to_log_date") <> "") Then
            If Not IsDate(collection("to_log_date")) Then
                ModelState.AddModelError("", "終了日付は有効な日付(YYYY/MM/DD)で入力してください")
            End If
        End If

        If Not ModelState.IsValid Then
            Return LoginLog()
        End If


        ' Search download logs
        Dim connectionString = Util.GetConnectionString
        Dim db As New WebFormDBDataContext(connectionString)
        Dim viewModel As New Models.DBModelDownloadLog
        Dim fromLogDate As DateTime = DateTime.MinValue
        If (collection("from_log_date") <> "") Then
            fromLogDate = DateTime.Parse(collection("from_log_date"))
        End If
        Dim toLogDate As DateTime = DateTime.MaxValue
        If (collection("to_log_date") <> "") Then
            ' The end date is moved forward one day here as well, so the whole last day falls
            ' inside the strict less-than test.
            toLogDate = DateTime.Parse(collection("to_log_date")).AddDays(1)
        End If

        ' This session key is separate from login_log_page, so paging one log does not move the
        ' other.
        Dim nowPage As Integer = If(Session("download_log_page"), 0)
        If collection("button") = "前頁" Then
            nowPage -= 1
        ElseIf collection("button") = "次頁" Then
            nowPage += 1
        Else
            nowPage = 0
        End If
        Session("download_log_page") = nowPage

        ' This page size comes from its own setting, so the two lists can page differently.
        Dim pageSize As Integer = Util.GetAppSetting("PageSizeDownloadLogList")
        Dim totalRecord = 0
        Try

            totalRecord = (From r As DownloadLog In db.GetTable(Of DownloadLog)() _
                            Where (collection("operator_id") = "" OrElse r.OPERATOR_ID.Contains(collection("operator_id"))) _
                            AndAlso (collection("from_log_date") = "" OrElse r.DOWNLOAD_DATE >= fromLogDate) _
                            AndAlso (collection("to_log_date") = "" OrElse r.DOWNLOAD_DATE < toLogDate) _
                            Select r).Count
            ' This mirrors the login query: the filters must match the count above, rows are
            ' ordered by newest download first, and Skip and Take select the page.
            viewModel.DownloadLog = (From r As DownloadLog In db.GetTable(Of DownloadLog)() _
                            Where (collection("operator_id") = "" OrElse r.OPERATOR_ID.Contains(collection("operator_id"))) _
                            AndAlso (collection("from_log_date") = "" OrElse r.DOWNLOAD_DATE >= fromLogDate) _
                            AndAlso (collection("to_log_date") = "" OrElse r.DOWNLOAD_DATE < toLogDate) _
                            Order By r.DOWNLOAD_DATE Descending).Skip(nowPage * pageSize).Take(pageSize)
        Catch ex As Exception
            Return RedirectToAction("Maintenance", "Home")

        End Try

        ' Assign view model
        viewModel.CurrentPage = nowPage
        If nowPage = 0 Then
            viewModel.HasPrevPage = False
        Else
            viewModel.HasPrevPage = True
        End If
        ' This is the same rule as the login list: for example, page 0 with a page size of 10 and
        ' 10 rows gives 0 + 10 < 10, which is false, so no Next page is offered.
        If nowPage * pageSize + pageSize < totalRecord Then
            viewModel.HasNextPage = True
        Else
            viewModel.HasNextPage = False
        End If
        Return View(viewModel)
    End Function

End Class
