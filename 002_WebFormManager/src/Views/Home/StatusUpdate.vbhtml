@Code
    ViewData("Title") = "ステータス更新"
End Code
<h2>ステータス更新</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<p>
        申込番号: @ViewData("seq_id")<br />
        ステータス: @Html.DropDownList("status")<br />
        コメント(256文字まで):<br />
        @Html.TextArea("comment", ViewData("comment"))<br />
        <input type="submit" name="button" value="確認" />
        <input type="submit" name="button" value="戻る" />
    </p>
End Using
