@Code
    ViewData("Title") = "ログイン"
End Code
<h2>ログイン</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<p>
        オペレータID: @Html.TextBox("operator_id")<br />
        パスワード: @Html.Password("password")<br />
        <input type="submit" value="ログイン" />
    </p>
End Using
<p>@Html.ActionLink("パスワード変更", "PasswordChange", "Account")</p>
