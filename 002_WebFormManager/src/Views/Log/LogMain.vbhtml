@Code
    ViewData("Title") = "ログ"
End Code
<h2>ログ</h2>
<ul>
    <li>@Html.ActionLink("ログインログ", "LoginLog")</li>
    <li>@Html.ActionLink("ダウンロードログ", "DownloadLog")</li>
</ul>
