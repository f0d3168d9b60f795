@ModelType EditUserData
@Code
    ViewData("Title") = "ユーザ編集"
End Code
<h2>ユーザ編集</h2>
@Using Html.BeginForm()
    @<div>
    @Html.ValidationSummary()
    <p>オペレータID: @Model.OPERATOR_ID</p>
    <p>オペレータ名 @Html.TextBox("operator_name", Model.OPERATOR_NAME)</p>
    <p>ロール
    @For Each r In Model.ROLE_LIST
        @<label>@Html.CheckBox(r.Value, r.Selected) @r.Text</label>
    Next
    </p>
    <p><label>@Html.CheckBox("disabled", Model.DISABLED) 無効</label> <label>@Html.CheckBox("lock", Model.LOCK) ロック</label></p>
    <input type="submit" name="button" value="確認" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
