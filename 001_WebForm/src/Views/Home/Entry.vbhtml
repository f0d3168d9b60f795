@ModelType List(Of SelectListItem)
@Code
    ViewData("Title") = "申込フォーム"
End Code
<h2>申込フォーム</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<table>
        <tr><th>氏名（漢字）</th><td>姓 @Html.TextBox("kanji_sei", ViewData("kanji_sei_value")) 名 @Html.TextBox("kanji_mei", ViewData("kanji_mei_value"))</td></tr>
        <tr><th>氏名（カナ）</th><td>セイ @Html.TextBox("kana_sei", ViewData("kana_sei_value")) メイ @Html.TextBox("kana_mei", ViewData("kana_mei_value"))</td></tr>
        <tr><th>生年月日</th><td>@Html.TextBox("birth_year", ViewData("birth_year_value"), New With {.size = 4})年 @Html.TextBox("birth_month", ViewData("birth_month_value"), New With {.size = 2})月 @Html.TextBox("birth_day", ViewData("birth_day_value"), New With {.size = 2})日</td></tr>
        <tr><th>性別</th><td>@For Each itm In Model
            @<label>@Html.RadioButton("gender", itm.Value, itm.Selected, New With {.id = "gender" & itm.Value}) @itm.Text</label>
        Next
        </td></tr>
        <tr><th>郵便番号</th><td>@Html.TextBox("zip1", ViewData("zip1_value"), New With {.size = 3})-@Html.TextBox("zip2", ViewData("zip2_value"), New With {.size = 4}) <input type="button" value="住所検索" onclick="postalLookup()" /></td></tr>
        <tr><th>都道府県</th><td>@Html.TextBox("address1", ViewData("address1_value"))</td></tr>
        <tr><th>市区郡</th><td>@Html.TextBox("address2", ViewData("address2_value"))</td></tr>
        <tr><th>町名・番地</th><td>@Html.TextBox("address3", ViewData("address3_value"))</td></tr>
        <tr><th>マンション・アパート名</th><td>@Html.TextBox("address4", ViewData("address4_value"))</td></tr>
        <tr><th>自宅電話番号</th><td>@Html.TextBox("tel1", ViewData("tel1_value"), New With {.size = 6})-@Html.TextBox("tel2", ViewData("tel2_value"), New With {.size = 5})-@Html.TextBox("tel3", ViewData("tel3_value"), New With {.size = 4})</td></tr>
        <tr><th>携帯電話番号</th><td>@Html.TextBox("m_tel1", ViewData("m_tel1_value"), New With {.size = 3})-@Html.TextBox("m_tel2", ViewData("m_tel2_value"), New With {.size = 4})-@Html.TextBox("m_tel3", ViewData("m_tel3_value"), New With {.size = 4})</td></tr>
        <tr><th>メールアドレス</th><td>@Html.TextBox("e_mail", ViewData("e_mail_value"))</td></tr>
        <tr><th>メールアドレス（確認）</th><td>@Html.TextBox("e_mail2", ViewData("e_mail2_value"))</td></tr>
        <tr><th>職業</th><td>@Html.DropDownList("occupation")</td></tr>
        <tr><th>画像認証</th><td><img src="@ViewData("watermarkUrl")" alt="画像認証コード" /><br />画像の数字を入力してください @Html.TextBox("watermark", ViewData("watermark_value"), New With {.size = 5})</td></tr>
    </table>
    @<input type="submit" name="button" value="次へ" />
    @Html.Raw(ViewData("testdata"))
End Using
<script>
function postalLookup() {
    var g = function (id) { return document.getElementById(id); }, x = new XMLHttpRequest();
    x.open("GET", "@Url.Content("~/Postal/Postal/")" + encodeURIComponent(g("zip1").value + g("zip2").value));
    x.onload = function () {
        var d = new DOMParser().parseFromString(x.responseText, "text/html");
        if (!d.getElementById("postal_address1").textContent) { alert("該当する住所がありません"); return; }
        for (var i = 1; i <= 3; i++) g("address" + i).value = d.getElementById("postal_address" + i).textContent;
    };
    x.send();
}
</script>
