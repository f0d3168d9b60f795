@Code
    ViewData("Title") = "ステータス更新確認"
End Code
<h2>ステータス更新確認</h2>
@Using Html.BeginForm()
    @<p>
        申込番号: @ViewData("seq_id")<br />
        旧ステータス: @ViewData("old_status")<br />
        新ステータス: @ViewData("new_status")<br />
        コメント: @ViewData("comment")<br />
        <input type="submit" name="button" value="保存" />
        <input type="submit" name="button" value="戻る" />
    </p>
End Using
