@Code
    ViewData("Title") = "パスワード変更"
End Code
<h2>パスワード変更</h2>
@Using Html.BeginForm()
    @<div>
    @Html.ValidationSummary()
    <p>オペレータID: @ViewData("operator_id")</p>
    <p>パスワード @Html.Password("password")</p>
    <p>パスワード(確認) @Html.Password("password2")</p>
    <input type="submit" name="button" value="確認" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
