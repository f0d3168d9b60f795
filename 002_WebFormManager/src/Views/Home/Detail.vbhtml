@ModelType IQueryable(Of CommentData)
@Code
    ViewData("Title") = "申込詳細"
End Code
<h2>申込詳細</h2>
<table border="1">
    <tr><th>申込番号</th><td>@ViewData("seq_id")</td></tr>
    <tr><th>ステータス</th><td>@ViewData("status")</td></tr>
    <tr><th>氏名(漢字)</th><td>@ViewData("kanji_name")</td></tr>
    <tr><th>氏名(カナ)</th><td>@ViewData("kana_name")</td></tr>
    <tr><th>生年月日</th><td>@ViewData("birthdate")</td></tr>
    <tr><th>性別</th><td>@ViewData("gender")</td></tr>
    <tr><th>郵便番号</th><td>@ViewData("zip")</td></tr>
    <tr><th>住所</th><td>@ViewData("address")</td></tr>
    <tr><th>電話番号</th><td>@ViewData("tel")</td></tr>
    <tr><th>携帯電話番号</th><td>@ViewData("m_tel")</td></tr>
    <tr><th>メールアドレス</th><td>@ViewData("email")</td></tr>
    <tr><th>職業</th><td>@ViewData("occupation")</td></tr>
    <tr><th>申込日時</th><td>@ViewData("request_date")</td></tr>
    <tr><th>IPアドレス</th><td>@ViewData("ip_address")</td></tr>
    <tr><th>セッションID</th><td>@ViewData("session_id")</td></tr>
</table>
<h3>ステータス履歴</h3>
<table border="1">
    <tr><th>日時</th><th>旧ステータス</th><th>新ステータス</th><th>コメント</th><th>オペレータID</th></tr>
    @For Each c In Model
        @<tr>
            <td>@c.CREATE_DATE.ToString("yyyy/MM/dd HH:mm:ss")</td>
            <td>@c.OLD_STATUS_TEXT</td>
            <td>@c.NEW_STATUS_TEXT</td>
            <td>@c.COMMENT</td>
            <td>@c.OPERATOR_ID</td>
        </tr>
    Next
</table>
@Using Html.BeginForm()
    @<p>
        <input type="submit" name="button" value="ステータス更新" />
        <input type="submit" name="button" value="戻る" />
    </p>
End Using
