@Code
    ViewData("Title") = "ユーザ編集確認"
End Code
<h2>ユーザ編集確認</h2>
@Using Html.BeginForm()
    @<div>
    <p>オペレータID: @ViewData("operator_id")</p>
    <p>オペレータ名: @ViewData("operator_name")</p>
    <p>ロール: @ViewData("role")</p>
    <p>無効: @(If(CBool(ViewData("disabled")), "はい", "いいえ"))</p>
    <p>ロック: @(If(CBool(ViewData("lock")), "はい", "いいえ"))</p>
    <input type="submit" name="button" value="保存" />
    <input type="submit" name="button" value="戻る" />
    </div>
End Using
