@Code
    ViewData("Title") = "パスワード変更確認"
End Code
<h2>パスワード変更確認</h2>
@Using Html.BeginForm()
    @<div>
    <p>オペレータID: @ViewData("operator_id")</p>
    <p>パスワード: @ViewData("password")</p>
    <input type="submit" name="button" value="保存" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
