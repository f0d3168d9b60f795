Imports System.Web.Mvc
Imports WebFormManager.Models

''' <summary>
''' Each POST action builds its own WebFormDBDataContext from the connection string. State moves
''' between requests through Session keys: AccountInfo is set on a successful login.
''' PasswordChangeData carries the pending password change from PasswordChange to
''' PasswordChangeConfirm. MessageBoxTitle and MessageBoxMessage carry the result text to
''' MessageBox.
''' </summary>
<HandleError()> _
Public Class AccountController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' ログイン画面
    ''' </summary>
    ''' <returns></returns>
    Function LogOn() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' ログイン認証
    ''' </summary>
    ''' <param name="collection"></param>
    ''' <returns></returns>
    <HttpPost()> _
    Function LogOn(ByVal collection As FormCollection) As ActionResult

        ' パスワードの暗号化文字列取得
        Dim encrypt_password = WebFormManager.Crypt.EncryptSHA256(collection("password"))

        ' オペレータID前後のスペース削除
        collection("operator_id") = collection("operator_id").Trim()

        ' 入力チェック
        If collection("operator_id") = "" Then
            ' Both required checks run before returning, so an empty ID and an empty password are
            ' reported together.
            ModelState.AddModelError("", "オペレータIDを入力してください")
        End If
        If collection("password") = "" Then
            ModelState.AddModelError("", "パスワードを入力してください")
        End If
        If Not ModelState.IsValid Then
            Return View()
        End If

        Dim con_str As String = WebFormManager.Util.GetConnectionString()
        Dim db As WebFormDBDataContext = New WebFormDBDataContext(con_str)

        ' ユーザー情報の取得
        Dim is_match As Boolean = False
        Dim is_locked As Boolean = False
        Dim is_disabled As Boolean = False

        Try
            ' The lock and disabled checks run before the password check. A locked or disabled
            ' account is refused even with the right password, and no failed attempt is counted or
            ' logged.
            db.checkUserLock(is_locked, collection("operator_id"))
            If is_locked Then
                ModelState.AddModelError("", "オペレータ(" & collection("operator_id") & ")はロックされています。管理者までご連絡ください")
                ' The error added just above makes this check true, so the view is always returned
                ' here. The same holds for the other three checks of this form below.
                If Not ModelState.IsValid Then
                    Return View()
                End If
            End If
            db.checkUserDisabled(is_disabled, collection("operator_id"))
            If is_disabled Then
                ModelState.AddModelError("", "オペレータ(" & collection("operator_id") & ")は無効化されています。管理者までご連絡ください")
                If Not ModelState.IsValid Then
                    Return View()
                End If
            End If
            ' The hash computed at the top is what gets compared, so the plain password is never
            ' passed to the database.
            db.checkPassword(is_match, collection("operator_id"), encrypt_password)
            If is_match Then
                ' ユーザー情報の取得
                Dim user = (From u In db.GetTable(Of MstUser)() Where u.OPERATOR_ID = collection("operator_id")).First()

                ' ユーザーの権限情報取得
                Dim role_list = (From rmap In db.GetTable(Of MapRole)() Join rmst In db.GetTable(Of MstRole)() On rmap.ROLE_ID Equals rmst.ROLE_ID Where rmap.OPERATOR_ID = collection("operator_id"))
                ' This query takes every role, not only the user's. Each role is added to ROLE as
                ' False first, and then the user's mapped roles are set to True, so every role
                ' name is present as a key. A duplicate ROLE_NAME would make Add throw, which ends
                ' in the Maintenance redirect.
                Dim roles = From rmst In db.GetTable(Of MstRole)() Select rmst

                ' アカウント情報の作成
                Dim account_info = New AccountInfo With _
                {.IsLogin = True, _
                 .OPERATOR_ID = user.OPERATOR_ID, _
                 .OPERATOR_NAME = user.OPERATOR_NAME, _
                 .LAST_LOGIN_DATE = user.LAST_LOGIN_DATE, _
                 .LAST_LOGIN_DATE2 = user.LAST_LOGIN_DATE2, _
                 .LAST_PASSWORD_CHANGE = Date.Parse(CStr(user.LAST_PASSWORD_CHANGE))}
                For Each role In roles
                    account_info.ROLE.Add(role.ROLE_NAME, False)
                Next
                For Each mapping In role_list
                    account_info.ROLE(mapping.rmst.ROLE_NAME) = True
                Next

                ' 初期化されたパスワードの場合には処理を終了する
                If user.INITIAL_PASSWORD Then
                    ' The initial-password and expiry checks run before the session is filled. A
                    ' user who must change the password is left with no AccountInfo in the
                    ' session.
                    ModelState.AddModelError("", "初期化されたパスワードです。パスワードを更新してください")
                    If Not ModelState.IsValid Then
                        Return View()
                    End If
                End If

                ' パスワードが期限切れの場合には処理を終了する
                If account_info.LAST_PASSWORD_CHANGE.AddDays(CInt(WebFormManager.Util.GetAppSetting("PasswordExpirationDay"))) < Date.Now Then
                    ModelState.AddModelError("", "パスワードの有効期限が過ぎています。パスワードを更新してください")
                    If Not ModelState.IsValid Then
                        Return View()
                    End If
                End If

                ' セッションの許可
                Session.Clear()
                ' The session is cleared before AccountInfo is stored, so pending password-change
                ' or message-box data from earlier requests does not carry over into the logged-in
                ' session.
                Session("AccountInfo") = account_info

                ' ユーザー情報の更新
                Using tran = New System.Transactions.TransactionScope()
                    ' The login date update, the failed-count reset and the success log commit
                    ' together when Complete is called. An exception before Complete rolls all
                    ' three back and leads to the Maintenance redirect.
                    db.updateLastLoginDate(collection("operator_id"))
                    db.resetFailedCount(collection("operator_id"))
                    db.insertLoginLog(collection("operator_id"), True, System.Web.HttpContext.Current.Request.UserHostAddress, Session.SessionID)
                    db.SubmitChanges()
                    tran.Complete()
                End Using

                Return RedirectToAction("Index", "Home")

            Else

                Using tran = New System.Transactions.TransactionScope()

                    ' FirstOrDefault lets an unknown operator ID through. Such an attempt is only
                    ' logged, with no counter change.
                    Dim target_user = (From u In db.GetTable(Of MstUser)() Where u.OPERATOR_ID = collection("operator_id")).FirstOrDefault()

                    ' 失敗回数を１つインクリメント
                    If target_user IsNot Nothing Then
                        db.incrementFailedCount(collection("operator_id"))
                        ' FAILED_COUNT is the value read before the increment, hence the minus
                        ' one. With PasswordFailedCount set to 3 and two earlier failures, 2 >= 2
                        ' holds, so the third consecutive failure locks the account.
                        If target_user.FAILED_COUNT >= CInt(WebFormManager.Util.GetAppSetting("PasswordFailedCount")) - 1 Then
                            db.updateUserLock(collection("operator_id"), True)
                        End If
                    End If

                    ' ログイン失敗記録保存
                    db.insertLoginLog(collection("operator_id"), False, System.Web.HttpContext.Current.Request.UserHostAddress, Session.SessionID)

                    ' コミット
                    db.SubmitChanges()
                    tran.Complete()

                End Using

                ModelState.AddModelError("", "ログインに失敗しました")

            End If

            ' Only the failed-password path reaches this line; it shows the form with the failure
            ' message.
            Return View()

        Catch ex As Exception

            ' Any exception in the database work, including the parsing of LAST_PASSWORD_CHANGE,
            ' sends the user to the Maintenance page instead of the form.
            Return RedirectToAction("Maintenance", "Home")

        End Try

    End Function
    
    ''' <summary>
    ''' アカウント情報の取り消し
    ''' </summary>
    ''' <returns></returns>
    Function LogOff() As ActionResult
        ' Clearing the whole session removes AccountInfo along with any pending password change or
        ' message text.
        Session.Clear()
        Return RedirectToAction("Index", "Home")
    End Function

    ''' <summary>
    ''' パスワード設定[入力]
    ''' </summary>
    ''' <returns></returns>
    Function PasswordChange() As ActionResult
        ' When the user comes back from the confirm page, the operator ID is filled in from the
        ' pending change kept in the session.
        Dim data = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        If data IsNot Nothing Then
            ViewData("operator_id_value") = data.OPERATOR_ID
        End If
        Return View()
    End Function

    ''' <summary>
    ''' パスワード設定[確認]
    ''' </summary>
    ''' <returns></returns>
    <HttpPost()> _
    Function PasswordChange(ByVal collection As FormCollection) As ActionResult

        Dim con_str As String = WebFormManager.Util.GetConnectionString()
        Dim db As New WebFormDBDataContext(con_str)

        ' Only the "確認" button validates. Any other button drops the pending change and returns to
        ' the login page.
        Select Case collection("button")
            Case "確認"

                ' オペレータID前後のスペース削除
                collection("operator_id") = collection("operator_id").Trim()

                ' The ID is echoed before validation so that a re-shown form keeps what was
                ' entered.
                ViewData("operator_id_value") = collection("operator_id")

                ' 入力チェック
                If collection("operator_id") = "" Then
                    ModelState.AddModelError("", "オペレータIDは必須項目です")
                ElseIf collection("old_password") = "" Then
                    ModelState.AddModelError("", "旧パスワードは必須項目です")
                Else
                    Dim enc_password = Crypt.EncryptSHA256(collection("old_password"))
                    ' Old password and ID are checked together by matching both the ID and the
                    ' stored hash. A wrong ID and a wrong password produce the same message.
                    Dim result = From t In db.GetTable(Of MstUser)() Where t.OPERATOR_ID = collection("operator_id") AndAlso t.ENCRYPTED_PASSWORD = enc_password
                    If result.Count = 0 Then
                        ModelState.AddModelError("", "オペレータIDまたは旧パスワードが間違っています")
                    End If
                End If

                ' The new password is checked even when the ID or the old password failed, so all
                ' problems appear in one response.
                If collection("new_password") = "" Then
                    ModelState.AddModelError("", "新パスワードは必須項目です")
                ElseIf Not WebFormManager.Util.ValidatePassword(collection("new_password")) Then
                    ModelState.AddModelError("", "新パスワードは半角英数字6文字-20文字で入力してください。また、英大文字、英小文字、数字の3種類の文字を含む必要があります。")
                End If
                If collection("new_password") <> collection("new_password2") Then
                    ModelState.AddModelError("", "新パスワードと新パスワード(確認)が異なっています")
                End If

                If Not ModelState.IsValid Then
                    Return View()
                End If

                ' The new password is held in plain form in the session until the confirm step
                ' hashes and saves it.
                Dim data = New PasswordChangeData()
                data.OPERATOR_ID = collection("operator_id")
                data.PASSWORD = collection("new_password")
                Session("PasswordChangeData") = data

                Return RedirectToAction("PasswordChangeConfirm", "Account")

            Case Else

                Session("PasswordChangeData") = Nothing
                Return RedirectToAction("LogOn", "Account")

        End Select

    End Function

    ''' <summary>
    ''' パスワード設定[確認]
    ''' </summary>
    ''' <returns></returns>
    Function PasswordChangeConfirm() As ActionResult
        Dim data = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        ' Opening the confirm page with no pending change returns the user to the input page.
        If data Is Nothing Then
            Return RedirectToAction("PasswordChange", "Account")
        End If
        ViewData("operator_id") = data.OPERATOR_ID
        ' A fixed mask is shown instead of the password, so its length is not revealed.
        ViewData("password") = "**********"
        Return View()
    End Function

    ''' <summary>
    ''' パスワード設定[保存]
    ''' </summary>
    ''' <returns></returns>
    <HttpPost()> _
    Function PasswordChangeConfirm(ByVal collection As FormCollection) As ActionResult
        Dim data = TryCast(Session("PasswordChangeData"), PasswordChangeData)
        If data Is Nothing Then
            Return RedirectToAction("PasswordChange", "Account")
        End If
        ' Any button other than "保存" leads back to PasswordChange with the pending data still in
        ' the session, so the operator ID stays filled in.
        If collection("button") = "保存" Then
            Dim con_str As String = WebFormManager.Util.GetConnectionString()
            Dim db As New WebFormDBDataContext(con_str)

            ' パスワードの暗号化
            Dim enc_password = Crypt.EncryptSHA256(data.PASSWORD)

            ' パスワード更新
            Try
                db.updatePassword(data.OPERATOR_ID, False, enc_password)
                db.SubmitChanges()
            Catch ex As Exception
                Return RedirectToAction("Maintenance", "Home")
            End Try

            ' The result text goes through the session because the redirect ends this request;
            ' MessageBox reads it on the next GET.
            Session("MessageBoxTitle") = "パスワード変更完了"
            Session("MessageBoxMessage") = "パスワード変更が完了しました"
            ' The pending change is removed only after a successful save. A failed update keeps it
            ' for another try.
            Session("PasswordChangeData") = Nothing
            Return RedirectToAction("MessageBox", "Account")

        End If
        Return RedirectToAction("PasswordChange", "Account")
    End Function

    ''' <summary>
    ''' メッセージボックス
    ''' </summary>
    ''' <returns></returns>
    Function MessageBox() As ActionResult
        ViewData("MessageBoxTitle") = Session("MessageBoxTitle")
        ViewData("MessageBoxMessage") = Session("MessageBoxMessage")
        Return View()
    End Function

    ''' <summary>
    ''' メッセージボックス 完了処理
    ''' </summary>
    ''' <returns></returns>
    <HttpPost()> _
    Function MessageBox(ByVal collection As FormCollection) As ActionResult
        ' The message keys are removed once the user acknowledges the message, so a later visit to
        ' MessageBox shows no stale text.
        Session("MessageBoxTitle") = Nothing
        Session("MessageBoxMessage") = Nothing
        Return RedirectToAction("LogOn", "Account")
    End Function

End Class
