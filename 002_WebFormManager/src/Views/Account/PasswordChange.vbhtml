@Code
    ViewData("Title") = "パスワード変更"
End Code
<h2>パスワード変更</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<p>
        オペレータID: @Html.TextBox("operator_id", ViewData("operator_id_value"))<br />
        旧パスワード: @Html.Password("old_password")<br />
        新パスワード: @Html.Password("new_password")<br />
        新パスワード(確認): @Html.Password("new_password2")<br />
        <input type="submit" name="button" value="確認" />
        <input type="submit" name="button" value="戻る" />
    </p>
End Using
