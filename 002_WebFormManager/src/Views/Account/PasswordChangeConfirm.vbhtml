@Code
    ViewData("Title") = "パスワード変更確認"
End Code
<h2>パスワード変更確認</h2>
@Using Html.BeginForm()
    @<p>
        オペレータID: @ViewData("operator_id")<br />
        新パスワード: @ViewData("password")<br />
        <input type="submit" name="button" value="保存" />
        <input type="submit" name="button" value="戻る" />
    </p>
End Using
