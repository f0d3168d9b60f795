@ModelType DBModelRequestData
@Code
    ViewData("Title") = "申込検索"
End Code
<h2>申込検索</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<div>
        <p>
            申込番号: @Html.TextBox("seq_id", ViewData("seq_id_value"))<br />
            氏名(漢字): 氏 @Html.TextBox("kanji_sei", ViewData("kanji_sei_value")) 名 @Html.TextBox("kanji_mei", ViewData("kanji_mei_value"))<br />
            氏名(カナ): 氏 @Html.TextBox("kana_sei", ViewData("kana_sei_value")) 名 @Html.TextBox("kana_mei", ViewData("kana_mei_value"))<br />
            郵便番号(数字7桁): @Html.TextBox("zip", ViewData("zip_value"))<br />
            メールアドレス: @Html.TextBox("email", ViewData("email_value"))<br />
            申込日(YYYY/MM/DD): @Html.TextBox("from_date", ViewData("from_date_value")) ～ @Html.TextBox("to_date", ViewData("to_date_value"))<br />
            <input type="submit" name="button" value="検索" />
        </p>
        @If Model IsNot Nothing Then
            @<table border="1">
                <tr><th>申込番号</th><th>氏名</th><th>カナ</th><th>郵便番号</th><th>メールアドレス</th><th>申込日時</th><th>ステータス</th></tr>
                @For Each r In Model.RequestData
                    @<tr>
                        <td>@Html.ActionLink(r.SEQ_ID.ToString(), "Detail", New With {.id = r.SEQ_ID})</td>
                        <td>@r.SEI_KANJI @r.MEI_KANJI</td>
                        <td>@r.SEI_KANA @r.MEI_KANA</td>
                        <td>@r.ZIP1-@r.ZIP2</td>
                        <td>@r.E_MAIL</td>
                        <td>@r.REQUEST_DATE.ToString("yyyy/MM/dd HH:mm:ss")</td>
                        <td>@r.STATUS_TEXT</td>
                    </tr>
                Next
            </table>
            @<p>
                @If Model.HasPrevPage Then
                    @<input type="submit" name="button" value="前頁" />
                End If
                @If Model.HasNextPage Then
                    @<input type="submit" name="button" value="次頁" />
                End If
            </p>
        End If
    </div>
End Using
<p>@Html.ActionLink("メニューへ", "Index", "Home")</p>
