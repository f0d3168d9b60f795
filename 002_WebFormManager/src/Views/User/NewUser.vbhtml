@ModelType List(Of SelectListItem)
@Code
    ViewData("Title") = "ユーザ新規登録"
End Code
<h2>ユーザ新規登録</h2>
@Using Html.BeginForm()
    @<div>
    @Html.ValidationSummary()
    <p>オペレータID @Html.TextBox("operator_id", ViewData("operator_id_value"))</p>
    <p>オペレータ名 @Html.TextBox("operator_name", ViewData("operator_name_value"))</p>
    <p>パスワード @Html.Password("password")</p>
    <p>パスワード(確認) @Html.Password("password2")</p>
    <p>ロール
    @For Each r In Model
        @<label>@Html.CheckBox(r.Value, r.Selected) @r.Text</label>
    Next
    </p>
    <input type="submit" name="button" value="確認" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
