@Code
    ViewData("Title") = "ユーザ新規登録確認"
End Code
<h2>ユーザ新規登録確認</h2>
@Using Html.BeginForm()
    @<div>
    <p>オペレータID: @ViewData("operator_id")</p>
    <p>オペレータ名: @ViewData("operator_name")</p>
    <p>パスワード: @ViewData("password")</p>
    <p>ロール: @ViewData("role")</p>
    <input type="submit" name="button" value="保存" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
