@Code
    ViewData("Title") = "入力内容の確認"
    ' The controller has already HTML-encoded every value, so they are written raw here.
End Code
<h2>入力内容の確認</h2>
<table>
    <tr><th>氏名（漢字）</th><td>@Html.Raw(ViewData("kanji_sei")) @Html.Raw(ViewData("kanji_mei"))</td></tr>
    <tr><th>氏名（カナ）</th><td>@Html.Raw(ViewData("kana_sei")) @Html.Raw(ViewData("kana_mei"))</td></tr>
    <tr><th>生年月日</th><td>@Html.Raw(ViewData("birth_year"))年@(Html.Raw(ViewData("birth_month")))月@(Html.Raw(ViewData("birth_day")))日</td></tr>
    <tr><th>性別</th><td>@Html.Raw(ViewData("gender"))</td></tr>
    <tr><th>郵便番号</th><td>@Html.Raw(ViewData("zip1"))-@Html.Raw(ViewData("zip2"))</td></tr>
    <tr><th>住所</th><td>@Html.Raw(ViewData("address1"))@Html.Raw(ViewData("address2"))@Html.Raw(ViewData("address3")) @Html.Raw(ViewData("address4"))</td></tr>
    <tr><th>自宅電話番号</th><td>@Html.Raw(ViewData("tel"))</td></tr>
    <tr><th>携帯電話番号</th><td>@Html.Raw(ViewData("m_tel"))</td></tr>
    <tr><th>メールアドレス</th><td>@Html.Raw(ViewData("e_mail"))</td></tr>
    <tr><th>職業</th><td>@Html.Raw(ViewData("occupation"))</td></tr>
</table>
@Using Html.BeginForm()
    @<input type="submit" name="button" value="戻る" />
    @<input type="submit" name="button" value="次へ" />
End Using
