@Code
    ViewData("Title") = "CSVダウンロード"
End Code
<h2>CSVダウンロード</h2>
@Using Html.BeginForm()
    @Html.ValidationSummary()
    @<p>
        申込日: @Html.DropDownList("FromYear")/@Html.DropDownList("FromMonth")/@Html.DropDownList("FromDay")
        ～ @Html.DropDownList("ToYear")/@Html.DropDownList("ToMonth")/@Html.DropDownList("ToDay")<br />
        <input type="submit" value="ダウンロード" />
    </p>
End Using
<p>@Html.ActionLink("メニューへ", "Index", "Home")</p>
