' Manages operator accounts: a paged search list, editing an operator's name, lock and disabled
' flags and roles, registering new operators, and changing passwords, with each change going
' through an input screen, a confirm screen and a message box. Every action except the MessageBox
' pair first requires an AccountInfo in session whose ROLE entry for "User Manager" is true, and
' otherwise redirects to Home/Maintenance. Input and confirm screens share state through the
' session keys EditUserData, NewUserData and PasswordChangeData, plus a page ID stored under
' ScreenDefine.sessionID_PID that the confirm actions check before doing anything. The required
' order is: the input POST validates and stores its data and sets the page ID, then the confirm
' GET displays it, and the confirm POST writes to the database and clears the session state. The
' confirm POST then redirects to MessageBox, which shows a title and message taken from session.
' The edit and new-user writes run inside a TransactionScope.
Imports System.Web.Mvc
Imports System.Transactions
Imports WebFormManager.Models

''' <summary>
''' Each action builds its own WebFormDBDataContext from GetConnectionString, and no data context is
''' kept on the controller between requests.
''' </summary>
Public Class UserController
    Inherits System.Web.Mvc.Controller

    ' GET: /User/UserManager
    Function UserManager() As ActionResult
        ' TryCast yields Nothing when the session has no AccountInfo, and OrElse short-circuits,
        ' so ROLE is only read on a real account. The same gate opens every action below except
        ' MessageBox.
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' The first visit shows the search screen with no model. The list is filled only by the
        ' POST.
        Return View()
    End Function

    ' POST: /User/UserManager
    <HttpPost()> _
    Function UserManager(ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' The search, previous-page and next-page buttons all run the same filtered query and
        ' differ only in how the page number moves.
        If collection("button") = "検索" OrElse collection("button") = "前頁" OrElse collection("button") = "次頁" Then
            Dim db As WebFormDBDataContext
            ' The trimmed ID is written back into the collection, so both the query filter and the
            ' echoed search field use the same trimmed text.
            collection("operator_id") = collection("operator_id").Trim()
            ViewData("operator_id_value") = collection("operator_id")

            ' db接続文字列を起動時に読み込む
            Dim conString As String = GetConnectionString()
            ' Initialize DB
            db = New WebFormDBDataContext(conString)

            Dim userDataModel As New DBModelMstUser()

            Dim defaultPageSize As Integer
            Dim currentPage As Integer
            Dim itemCount As Integer

            ' The page number is kept in the session between posts. The previous and next buttons
            ' move it by one, and a search starts again from the first page.
            currentPage = If(Session("user_page"), 0)
            If collection("button") = "前頁" Then
                currentPage -= 1
            ElseIf collection("button") = "次頁" Then
                currentPage += 1
            Else
                currentPage = 0
            End If
            ' The adjusted page is written back so the next previous/next press continues from it.
            ' A search press resets it to 0.
            Session("user_page") = currentPage
            ' The page size from app settings drives both the Skip/Take window and the HasNextPage
            ' test below.
            defaultPageSize = GetAppSetting("PageSizeUserList")

            itemCount = 0
            Try
                ' The same filter and order are counted separately, because the total is needed to
                ' decide whether a next page exists. Contains with empty search text matches every
                ' operator ID.
                itemCount = (From u As MstUser In db.GetTable(Of MstUser)
                             Where u.OPERATOR_ID.Contains(collection("operator_id"))
                             Order By u.OPERATOR_ID
                             Select New UserData() With _
                             {
                                 .OPERATOR_ID = u.OPERATOR_ID,
                                 .OPERATOR_NAME = u.OPERATOR_NAME,
                                 .ROLE = db.GetUserRole(u.OPERATOR_ID),
                                 .DATE_CREATED = u.DATE_CREATED,
                                 .DISABLED = u.DISABLED,
                                 .LOCK = u.LOCK
                             }).Count()
                ' The page window starts at currentPage * pageSize. For example, with a page size
                ' of 20 and currentPage 2, Skip(40).Take(20) returns rows 41 to 60 of the ordered
                ' result.
                userDataModel.UserData = (From u As MstUser In db.GetTable(Of MstUser)
                                           Where u.OPERATOR_ID.Contains(collection("operator_id"))
                                           Order By u.OPERATOR_ID
                                           Select New UserData() With _
                                           {
                                               .OPERATOR_ID = u.OPERATOR_ID,
                                               .OPERATOR_NAME = u.OPERATOR_NAME,
                                               .ROLE = db.GetUserRole(u.OPERATOR_ID),
                                               .DATE_CREATED = u.DATE_CREATED,
                                               .DISABLED = u.DISABLED,
                                               .LOCK = u.LOCK
                                           }).Skip(currentPage * defaultPageSize).Take(defaultPageSize)
            Catch ex As Exception
                ' Any database error while building the query or the count sends the user to the
                ' maintenance page instead of showing a partial list.
                Return RedirectToAction("Maintenance", "Home")
            End Try
            userDataModel.CurrentPage = currentPage
            ' A previous page exists on every page except page 0.
            If currentPage = 0 Then
                userDataModel.HasPrevPage = False
            Else
                userDataModel.HasPrevPage = True
            End If
            ' A next page exists when the end of this page falls short of the total. With a size
            ' of 20 and 45 items, page 1 gives 40 < 45, so true, and page 2 gives 60 < 45, so
            ' false.
            If currentPage * defaultPageSize + defaultPageSize < itemCount Then
                userDataModel.HasNextPage = True
            Else
                userDataModel.HasNextPage = False
            End If
            Return View(userDataModel)

        ElseIf collection("button") = "新規登録" Then
            ' Setting this page ID is what lets the NewUser GET pass its page check.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_NewUser
            Return RedirectToAction("NewUser", "User")
        Else
            ' Any other button value re-renders the empty search screen.
            Return View()
        End If
    End Function

    ' GET: /User/EditUser/5
    Function EditUser(ByVal id As String) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' EditUserData for this operator is present when the user comes back from the confirm
        ' screen. In that case the pending edits are shown instead of the stored row, and only the
        ' role list is rebuilt from the database.
        Dim user = TryCast(Session("EditUserData"), EditUserData)
        Dim conString As String
        Dim db As WebFormDBDataContext
        conString = GetConnectionString()
        db = New WebFormDBDataContext(conString)
        ' The stored row is loaded when there are no pending edits, or when the pending edits
        ' belong to a different operator than the one requested.
        If user Is Nothing OrElse user.OPERATOR_ID <> id Then
            ' First() requires a row with this ID; without one it throws
            ' InvalidOperationException.
            Dim dbUser = (From u As MstUser In db.GetTable(Of MstUser)
                                   Where u.OPERATOR_ID = id).First()
            ' The join yields the roles already mapped to this operator, and each result exposes
            ' the role master row as rmst.
            Dim userMap = (From rmap As MapRole In db.GetTable(Of MapRole)
                           Join
                            rmst As MstRole In db.GetTable(Of MstRole) _
                             On rmap.ROLE_ID Equals rmst.ROLE_ID
                           Where rmap.OPERATOR_ID = id)
            ' Every role, in ROLE_ID order, becomes one list item, so the checkbox order follows
            ' ROLE_ID.
            Dim roleMst = (From rmst As MstRole In db.GetTable(Of MstRole)
                           Order By rmst.ROLE_ID)

            user = New EditUserData()
            user.OPERATOR_ID = dbUser.OPERATOR_ID
            user.OPERATOR_NAME = dbUser.OPERATOR_NAME
            user.DISABLED = dbUser.DISABLED
            user.LOCK = dbUser.LOCK

            Dim roleList As New List(Of SelectListItem)
            ' ROLE is keyed by role name and starts with every role set to False. Hashtable.Add
            ' throws if two roles share a name.
            user.ROLE = New Hashtable
            For Each rmst In roleMst
                roleList.Add(New SelectListItem With _
                             {.Text = rmst.ROLE_NAME,
                              .Value = rmst.ROLE_NAME,
                              .Selected = False})
                user.ROLE.Add(rmst.ROLE_NAME, False)
            Next

            ' Each mapped role flips both its ROLE entry and its matching list item to selected.
            For Each userRmap In userMap
                user.ROLE(userRmap.rmst.ROLE_NAME) = True
                For Each listItem In roleList
                    If listItem.Value = userRmap.rmst.ROLE_NAME Then
                        listItem.Selected = True
                    End If
                Next
            Next

            user.ROLE_LIST = roleList
        Else
            Dim userMap = (From rmap As MapRole In db.GetTable(Of MapRole)
                           Join
                            rmst As MstRole In db.GetTable(Of MstRole) _
                             On rmap.ROLE_ID Equals rmst.ROLE_ID
                           Where rmap.OPERATOR_ID = id)
            Dim roleMst = From rmst As MstRole In db.GetTable(Of MstRole)
                       Order By rmst.ROLE_ID
            Dim roleList As New List(Of SelectListItem)
            ' The list is rebuilt from the current role master, and its selections come from the
            ' pending ROLE table rather than from the database mapping.
            For Each rmst In roleMst
                roleList.Add(New SelectListItem With _
                             {.Text = rmst.ROLE_NAME,
                              .Value = rmst.ROLE_NAME,
                              .Selected = False})
            Next
            For Each listItem In roleList
                If user.ROLE(listItem.Value) = True Then
                    listItem.Selected = True
                End If
            Next
            user.ROLE_LIST = roleList
        End If
        ' These ViewData values hold the ID and name that the view displays in its input fields.
        ViewData("operator_id_value") = user.OPERATOR_ID
        ViewData("operator_name_value") = user.OPERATOR_NAME
        Return View(user)
    End Function

    ' POST: /User/EditUser/5
    <HttpPost()> _
    Function EditUser(ByVal id As String, ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        'キャンセル押下時
        If collection("button") = "戻る" Then
            ' Clearing EditUserData means the next EditUser GET reloads the operator from the
            ' database instead of showing abandoned edits.
            Session(ScreenDefine.sessionID_PID) = Nothing
            Session("EditUserData") = Nothing
            Return RedirectToAction("UserManager", "User")
        End If
        ' The trimmed name is written back, so validation, the echoed field and the stored edit
        ' all see the same text.
        collection("operator_name") = collection("operator_name").Trim()
        ViewData("operator_id_value") = id
        ViewData("operator_name") = collection("operator_name")
        '選択されたロールを設定
        Dim editData As New EditUserData
        editData.OPERATOR_ID = id
        editData.OPERATOR_NAME = collection("operator_name")
        Dim roleForSetting As New Hashtable
        ' db接続文字列を起動時に読み込む
        Dim conString As String = GetConnectionString()
        ' Initialize DB
        Dim db As WebFormDBDataContext = New WebFormDBDataContext(conString)

        ' The query is enumerated twice below, and each For Each runs it against the database
        ' again.
        Dim roleMst = From r In db.GetTable(Of MstRole) Order By r.ROLE_ID
        Dim roleList As New List(Of SelectListItem)
        For Each rmst In roleMst
            roleList.Add(New SelectListItem With _
                             {.Text = rmst.ROLE_NAME,
                              .Value = rmst.ROLE_NAME,
                              .Selected = False})
        Next
        For Each rmst In roleMst
            ' Every role must be posted under its own name. GetValues returns Nothing for a
            ' missing field, and only the first posted value for each name is kept.
            roleForSetting.Add(rmst.ROLE_NAME, Request.Form.GetValues(rmst.ROLE_NAME)(0))
            For Each listItem In roleList
                ' Here the posted value is used as a Boolean, so it must be text that converts to
                ' one, such as "true" or "false".
                If listItem.Value = rmst.ROLE_NAME AndAlso Request.Form.GetValues(rmst.ROLE_NAME)(0) Then
                    listItem.Selected = True
                End If
            Next
        Next
        ' ROLE carries the per-role choices to the confirm and save steps, and ROLE_LIST lets the
        ' view redraw the checkboxes.
        editData.ROLE = roleForSetting
        editData.ROLE_LIST = roleList
        ' The disabled and lock flags also take the first value posted under their field names.
        editData.DISABLED = Request.Form.GetValues("disabled")(0)
        editData.LOCK = Request.Form.GetValues("lock")(0)

        'オペレータ名の入力チェック
        If (collection("operator_name") = "") Then
            ' Each check adds its own error and none returns early, so all problems are reported
            ' together. An empty name fails only the required check, since its length is 0.
            ModelState.AddModelError("", "オペレータ名は必須項目です")
        End If
        If (collection("operator_name").Length > 20) Then
            ModelState.AddModelError("", "オペレータ名は20文字以内で入力してください")
        End If
        If (IncludeSpecialCharacter(collection("operator_name"))) Then
            ModelState.AddModelError("", "オペレータ名に機種依存文字は使えません")

        End If

        ' Roleの選択状況をチェック
        Dim oneOrMoreRoleChecked As Boolean = False
        ' The edit is rejected unless at least one role entry compares equal to True. Stopping at
        ' the first match is enough to decide this.
        For Each key As String In roleForSetting.Keys
            If roleForSetting(key) = True Then
                oneOrMoreRoleChecked = True
                Exit For
            End If
        Next
        If Not oneOrMoreRoleChecked Then
            ModelState.AddModelError("", "ロールは１つは選択してください")
        End If

        ' On failure the view gets editData, so the typed name and the checked roles survive the
        ' redisplay.
        If Not ModelState.IsValid Then
            Return View(editData)
        End If
        ' The data is stored before the page ID is set, and EditUserConfirm relies on both being
        ' present.
        Session("EditUserData") = editData
        Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_EditUserConfirm
        Return RedirectToAction("EditUserConfirm", "User")
    End Function

    ' GET: /User/EditUserConfirm
    Function EditUserConfirm() As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' A confirm request that did not come straight from a successful EditUser POST finds a
        ' different page ID and is redirected.
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_EditUserConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        Dim editData = TryCast(Session("EditUserData"), EditUserData)
        ' The selected names are joined as ",A,C". Because EditUserData is only stored after the
        ' at-least-one-role check passes, the string is never empty, and Substring(1) drops the
        ' leading comma to give "A,C".
        Dim roleString as String = ""
        ViewData("operator_id") = editData.OPERATOR_ID
        ViewData("operator_name") = editData.OPERATOR_NAME
        For Each r As String In editData.ROLE.Keys
            If editData.ROLE(r) = True Then
                roleString += "," & r
            End If
        Next
        ViewData("role") = roleString.Substring(1)
        ViewData("lock") = editData.LOCK
        ViewData("disabled") = editData.DISABLED
        Return View()
    End Function

    ' POST: /User/EditUserConfirm
    <HttpPost()> _
    Function EditUserConfirm(ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_EditUserConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' EditUserData is left in session on back, so EditUser finds edits for the same operator
        ' ID and shows them again.
        Dim editData = TryCast(Session("EditUserData"), EditUserData)
        ' back button press
        If collection("button") = "戻る" Then
            ' The page ID goes back to the edit screen, so this confirm screen can no longer be
            ' posted until EditUser validates again.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_EditUser
            Return RedirectToAction("EditUser/" & editData.OPERATOR_ID, "User")
        End If

        Dim conString As String
        Dim db As WebFormDBDataContext

        ' This button press(Save).
        ' Initialize data base.
        conString = GetConnectionString()
        db = New WebFormDBDataContext(conString)

        ' The user update, the removal of every role mapping and the re-insert of each selected
        ' role commit together. Leaving the Using without Complete, including through the Return
        ' in the Catch, rolls all of them back.
        Using scope As TransactionScope = New TransactionScope()
            Try
                db.updateUserMst(editData.OPERATOR_ID, editData.OPERATOR_NAME, editData.LOCK, editData.DISABLED)
                ' Delete and insert role
                db.deleteRoleMap(editData.OPERATOR_ID)

                For Each r As String In editData.ROLE.Keys
                    '各ロールについて、選択されていればインサートする（繰り返し）
                    If editData.ROLE(r) = True Then
                        ' The role ID is looked up by name at save time. If no role has that name
                        ' any more, First() throws and the whole update rolls back.
                        Dim rId As Integer = (From t As MstRole In db.GetTable(Of MstRole)
                                        Where t.ROLE_NAME = r
                                        Select t.ROLE_ID).First()
                        db.insertRoleMap(editData.OPERATOR_ID, rId)
                    End If
                Next
                db.SubmitChanges()
                ' Complete is reached only after every statement and SubmitChanges have succeeded.
                scope.Complete()
            Catch ex As Exception
                Return RedirectToAction("Maintenance", "Home")
            End Try
        End Using
        ' データベース更新完了のためグローバルに持つセッションデータをnullメッセージを設定
        Session("MessageBoxTitle") = "ユーザ更新完了"
        ' The message box reads its title and message from session, because the redirect carries
        ' no model.
        Session("MessageBoxMessage") = "ユーザ更新が完了しました"
        ' Clearing both keys ends the flow: the confirm page check fails on a repost, and a later
        ' EditUser reloads from the database.
        Session("EditUserData") = Nothing
        Session(ScreenDefine.sessionID_PID) = Nothing
        Return RedirectToAction("MessageBox", "User")

    End Function

    ' GET: /User/NewUser
    Function NewUser() As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' The page ID is set either by the new-registration button on the list or by the back
        ' button on the new-user confirm screen.
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_NewUser Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' db接続文字列を起動時に読み込む
        Dim conString As String = GetConnectionString()
        ' Initialize DB
        Dim db As WebFormDBDataContext = New WebFormDBDataContext(conString)

        ' The checkbox list is always rebuilt from the role master, in ROLE_ID order.
        Dim roleMst = From r In db.GetTable(Of MstRole) Order By r.ROLE_ID
        Dim roleList As New List(Of SelectListItem)
        For Each rmst In roleMst
            roleList.Add(New SelectListItem With _
                             {.Text = rmst.ROLE_NAME,
                              .Value = rmst.ROLE_NAME,
                              .Selected = False})
        Next
        ' NewUserData is present after coming back from confirm, and then the ID, name and role
        ' choices are shown again. The password is not refilled.
        Dim newData = TryCast(Session("NewUserData"), NewUserData)
        If Not newData Is Nothing Then
            ViewData("operator_id_value") = newData.OPERATOR_ID
            ViewData("operator_name_value") = newData.OPERATOR_NAME
            For Each r As String In newData.ROLE.Keys
                For Each listItem In roleList
                    If listItem.Value = r AndAlso newData.ROLE(r) Then
                        listItem.Selected = True
                    End If
                Next
            Next
        End If
        Return View(roleList)
    End Function

    ' POST: /User/NewUser
    <HttpPost()> _
    Function NewUser(ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_NewUser Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' キャンセル押下時
        If collection("button") = "戻る" Then
            ' Only the page ID is cleared here, so NewUserData stays in session and its values
            ' appear again on the next NewUser visit.
            Session(ScreenDefine.sessionID_PID) = Nothing
            Return RedirectToAction("UserManager", "User")
        End If
        ' All four fields are trimmed before validation, so surrounding spaces never become part
        ' of an ID, a name or a password.
        collection("operator_id") = collection("operator_id").Trim()
        collection("operator_name") = collection("operator_name").Trim()
        collection("password") = collection("password").Trim()
        collection("password2") = collection("password2").Trim()

        '選択されたロールを設定
        Dim roleForSetting As New Hashtable

        ' The echo values are set before validation, so they are already in place when errors
        ' cause the form to be redisplayed.
        ViewData("operator_id_value") = collection("operator_id")
        ViewData("operator_name_value") = collection("operator_name")

        ' db接続文字列を起動時に読み込む
        Dim conString As String = GetConnectionString()
        ' Initialize DB
        Dim db As WebFormDBDataContext = New WebFormDBDataContext(conString)

        Dim roleMst = From r In db.GetTable(Of MstRole) Order By r.ROLE_ID
        Dim roleList As New List(Of SelectListItem)
        For Each rmst In roleMst
            roleList.Add(New SelectListItem With _
                             {.Text = rmst.ROLE_NAME,
                              .Value = rmst.ROLE_NAME,
                              .Selected = False})
        Next
        ' As in EditUser, each role name must be posted, and its first value is converted to
        ' Boolean for the selected check.
        For Each rmst In roleMst
            roleForSetting.Add(rmst.ROLE_NAME, Request.Form.GetValues(rmst.ROLE_NAME)(0))
            For Each listItem In roleList
                If listItem.Value = rmst.ROLE_NAME AndAlso Request.Form.GetValues(rmst.ROLE_NAME)(0) Then
                    listItem.Selected = True
                End If
            Next
        Next
        'オペレータIDの入力チェック

        ' オペレータID必須項目
        If (collection("operator_id") = "") Then
            ' The duplicate lookup runs only for a non-empty ID, and any existing row with exactly
            ' this ID is an error.
            ModelState.AddModelError("", "オペレータIDは必須項目です")
        Else
            ' 重複チェック
            Dim sameUser = From t As MstUser In db.GetTable(Of MstUser)
                             Where t.OPERATOR_ID = collection("operator_id")
            Dim sameUserCount As Integer = sameUser.Count()
            If sameUserCount > 0 Then
                ModelState.AddModelError("", "オペレータID(" & collection("operator_id") & ")はすでに登録されています")
            End If
        End If

        ' オペレータIDに使用可能な文字入力されている
        If Not IsAlphaNumeric(collection("operator_id")) Then
            ' The character and length checks still run when the ID is empty, so an empty ID can
            ' collect more than one error.
            ModelState.AddModelError("", "オペレータIDは半角英数字で入力してください")
        End If
        ' オペレータIDは10文字以内
        If (collection("operator_id").Length > 10) Then
            ' An ID of 11 or more characters after trimming is rejected.
            ModelState.AddModelError("", "オペレータIDは10文字以内で入力してください")
        End If

        'オペレータ名の入力チェック
        ' オペレータ名は必須項目
        If (collection("operator_name") = "") Then
            ModelState.AddModelError("", "オペレータ名は必須項目です")
        End If
        ' オペレータ名は20文字以内
        If (collection("operator_name").Length > 20) Then
            ModelState.AddModelError("", "オペレータ名は20文字以内で入力してください")
        End If
        ' オペレータ名に使用可能な文字入力されている
        If (IncludeSpecialCharacter(collection("operator_name"))) Then
            ModelState.AddModelError("", "オペレータ名に機種依存文字は使えません")
        End If

        ' Roleの選択状況をチェック
        Dim oneOrMoreRoleChecked As Boolean = False
        ' At least one role must be selected before a new operator can be registered.
        For Each key As String In roleForSetting.Keys
            If roleForSetting(key) = True Then
                oneOrMoreRoleChecked = True
                Exit For
            End If
        Next
        If Not oneOrMoreRoleChecked Then
            ModelState.AddModelError("", "ロールは１つは選択してください")
        End If

        ' パスワード必須項目
        If (collection("password") = "") Then
            ' The password rules are checked only when something was entered. The match check
            ' below runs either way.
            ModelState.AddModelError("", "パスワードは必須項目です")
        Else
            If Not ValidatePassword(collection("password")) Then
                ModelState.AddModelError("", "パスワードは半角英数字6文字-20文字で入力してください。また、英大文字、英小文字、数字の3種類の文字を含む必要があります。")
            End If
        End If

        ' パスワードとパスワード（確認）が一致している
        If collection("password") <> collection("password2") Then
            ModelState.AddModelError("", "パスワードとパスワード(確認)が異なっています")
        End If

        ' 入力項目チェックでエラーがあれば処理中断
        If Not ModelState.IsValid Then
            ' Errors redisplay the view with roleList, keeping the checked roles, and the ID and
            ' name come back through ViewData.
            Return View(roleList)
        End If

        ' データベース登録前に入力項目をセッションに保存
        Dim newData As New NewUserData()
        ' The password goes to the confirm step as entered inside NewUserData, and it is only
        ' hashed at save time.
        newData.OPERATOR_ID = collection("operator_id")
        newData.OPERATOR_NAME = collection("operator_name")
        newData.PASSWORD = collection("password")
        newData.ROLE = roleForSetting
        Session("NewUserData") = newData
        ' The page ID is set last, once the data it guards is already in session.
        Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_NewUserConfirm
        Return RedirectToAction("NewUserConfirm", "User")
    End Function

    ' GET: /User/NewUserConfirm
    Function NewUserConfirm() As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_NewUserConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        Dim newData = TryCast(Session("NewUserData"), NewUserData)
        ' The role string is built the same way as in EditUserConfirm. The role check in NewUser
        ' guarantees at least one name, so Substring(1) has a leading comma to drop.
        Dim roleString as String = ""
        ViewData("operator_id") = newData.OPERATOR_ID
        ViewData("operator_name") = newData.OPERATOR_NAME
        For Each role As String In newData.ROLE.Keys
            If newData.ROLE(role) = True Then
                roleString += "," & role
            End If
        Next
        ViewData("role") = roleString.Substring(1)
        ' A fixed mask is shown, so the view never reveals the password or its length.
        ViewData("password") = "**********"
        Return View()
    End Function

    ' POST: /User/NewUserConfirm
    <HttpPost()> _
    Function NewUserConfirm(ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_NewUserConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        Dim newData = TryCast(Session("NewUserData"), NewUserData)
        ' back button press
        If collection("button") = "戻る" Then
            ' NewUserData is kept on back, so NewUser shows the entered values again.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_NewUser
            Return RedirectToAction("NewUser", "User")
        End If

        ' Only the save button writes. Any other button value just redisplays the confirm view.
        If collection("button") = "保存" Then
            Dim conString As String
            Dim db As WebFormDBDataContext
            ' The stored password is the result of Crypt.EncryptSHA256, not the typed text.
            Dim pwd As String = Crypt.EncryptSHA256(newData.PASSWORD)

            ' This button press(Save).
            ' Initialize data base.
            conString = GetConnectionString()
            db = New WebFormDBDataContext(conString)

            ' 登録処理
            Using scope As TransactionScope = New TransactionScope()
                Try
                    ' The user row and its role mappings commit together. If any insert fails, for
                    ' example an ID registered by someone else since the duplicate check, the
                    ' scope rolls back and no user is left without roles.
                    db.insertUserMst(newData.OPERATOR_ID, pwd, newData.OPERATOR_NAME)
                    For Each r As String In newData.ROLE.Keys
                        '各ロールについて、選択されていればインサートする（繰り返し）
                        If newData.ROLE(r) = True Then
                            ' Each selected role name is resolved to its ROLE_ID at save time, and
                            ' a missing name throws into the Catch below.
                            Dim rId As Integer = (From t As MstRole In db.GetTable(Of MstRole)
                                            Where t.ROLE_NAME = r
                                            Select t.ROLE_ID).First()
                            db.insertRoleMap(newData.OPERATOR_ID, rId)
                        End If
                    Next
                    db.SubmitChanges()
                    scope.Complete()
                Catch ex As Exception
                    Return RedirectToAction("Maintenance", "Home")
                End Try
            End Using
            ' データベース更新完了のためグローバルに持つセッションデータをnullメッセージを設定
            Session("MessageBoxTitle") = "ユーザ登録完了"
            Session("MessageBoxMessage") = "ユーザ登録が完了しました"
            ' Clearing NewUserData and the page ID means the next NewUser starts empty and this
            ' confirm cannot be posted again.
            Session("NewUserData") = Nothing
            Session(ScreenDefine.sessionID_PID) = Nothing
            Return RedirectToAction("MessageBox", "User")
        Else
            Return View()
        End If
    End Function

    ' GET: /User/PasswordChange/5
    Function PasswordChange(ByVal id As String) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' PasswordChangeData is checked against the requested operator, so pending data for
        ' another operator is ignored.
        Dim changeData = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        If changeData Is Nothing OrElse changeData.OPERATOR_ID <> id Then
            ViewData("operator_id") = id
        Else
            ViewData("operator_id") = changeData.OPERATOR_ID
        End If
        Return View()
    End Function

    ' POST: /User/PasswordChange/5
    <HttpPost()> _
    Function PasswordChange(ByVal id As String, ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        ' The back button clears the page ID and leaves any PasswordChangeData in session.
        If collection("button") = "戻る" Then
            Session(ScreenDefine.sessionID_PID) = Nothing
            Return RedirectToAction("UserManager", "User")
        End If
        ' Only the confirm button validates. Any other button value redisplays the input view.
        If collection("button") = "確認" Then

            'パスワード入力チェック
            ' パスワード必須項目
            If (collection("password") = "") Then
                ModelState.AddModelError("", "パスワードは必須項目です")
            Else
                ' The format rules apply only to a non-empty password, while the match check below
                ' always runs.
                If Not ValidatePassword(collection("password")) Then
                    ModelState.AddModelError("", "パスワードは半角英数字6文字-20文字で入力してください。また、英大文字、英小文字、数字の3種類の文字を含む必要があります。")
                End If
            End If

            ' パスワードとパスワード（確認）が一致している
            If collection("password") <> collection("password2") Then
                ModelState.AddModelError("", "パスワードとパスワード(確認)が異なっています")
            End If

            ' データベース登録前に入力項目をセッションに保存
            Dim changeData As New PasswordChangeData()
            ' The entered data is stored in session before the validity check, and this happens
            ' whether or not the checks passed.
            changeData.OPERATOR_ID = id
            changeData.PASSWORD = collection("password")
            Session("PasswordChangeData") = changeData

            ' 入力項目チェックでエラーがあれば処理中断
            If Not ModelState.IsValid Then
                ' The GET action is called within this same request, so the ModelState errors
                ' added above reach the view it returns.
                Return PasswordChange(id)
            End If

            ' Both PasswordChangeConfirm actions check for this page ID.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_PasswordChangeConfirm
            ' The confirm actions accept the request only because of the page ID set just above.
            Return RedirectToAction("PasswordChangeConfirm", "User")
        Else
            Return View()
        End If
    End Function

    ' GET: /User/PasswordChangeConfirm
    Function PasswordChangeConfirm() As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_PasswordChangeConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        ' Only the operator ID and a fixed mask are shown; the new password itself never reaches
        ' the view.
        Dim changeData = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        ViewData("operator_id") = changeData.OPERATOR_ID
        ViewData("password") = "**********"
        Return View()
    End Function

    ' POST: /User/PasswordChangeConfirm
    <HttpPost()> _
    Function PasswordChangeConfirm(ByVal collection As FormCollection) As ActionResult
        Dim account = TryCast(Session("AccountInfo"), AccountInfo)
        If account Is Nothing OrElse Not account.ROLE("User Manager") Then
            Return RedirectToAction("Maintenance", "Home")
        End If
        If Session(ScreenDefine.sessionID_PID) <> ScreenDefine.pageId_User_PasswordChangeConfirm Then
            Return RedirectToAction("Maintenance", "Home")
        End If

        Dim changeData = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        ' back button press
        If collection("button") = "戻る" Then
            ' Going back resets the page ID to the input screen and keeps PasswordChangeData for
            ' that operator.
            Session(ScreenDefine.sessionID_PID) = ScreenDefine.pageId_User_PasswordChange
            Return RedirectToAction("PasswordChange/" & changeData.OPERATOR_ID, "User")
        End If

        If collection("button") = "保存" Then
            Dim conString As String
            Dim db As WebFormDBDataContext
            ' As with a new user, only the Crypt.EncryptSHA256 result is passed to the database.
            Dim pwd As String = Crypt.EncryptSHA256(changeData.PASSWORD)

            ' This button press(Save).
            ' Initialize data base.
            conString = GetConnectionString()
            db = New WebFormDBDataContext(conString)

            Try
                ' This is a single update call, so there is no TransactionScope. On failure the
                ' session data is kept and the user is sent to maintenance.
                db.updatePassword(changeData.OPERATOR_ID, True, pwd)
                db.SubmitChanges()
            Catch ex As Exception
                Return RedirectToAction("Maintenance", "Home")
            End Try
            ' データベース更新完了のためグローバルに持つセッションデータをnullメッセージを設定
            Session("MessageBoxTitle") = "パスワード変更完了"
            Session("MessageBoxMessage") = "パスワード変更が完了しました"
            ' Clearing the data and the page ID prevents the same change from being saved again
            ' through a repost.
            Session("PasswordChangeData") = Nothing
            Session(ScreenDefine.sessionID_PID) = Nothing
            Return RedirectToAction("MessageBox", "User")
        Else
            Return View()
        End If
    End Function

    ' GET: /User/MessageBox
    Function MessageBox() As ActionResult
        ' MessageBox has no role or page check. It just shows whatever title and message the last
        ' save put in session.
        ViewData("MessageBoxTitle") = Session("MessageBoxTitle")
        ViewData("MessageBoxMessage") = Session("MessageBoxMessage")
        Return View()
    End Function

    ' POST: /User/MessageBox
    <HttpPost()> _
    Function MessageBox(ByVal collection As FormCollection) As ActionResult
        ' Clear session global variable 
        Session("MessageBoxTitle") = Nothing
        ' Both message keys are cleared before returning to the user list, so a later visit to
        ' MessageBox shows nothing stale.
        Session("MessageBoxMessage") = Nothing
        Return RedirectToAction("UserManager", "User")
    End Function
End Class

