@Code
    ViewData("Title") = "メニュー"
End Code
<h2>メニュー</h2>
<ul>
    <li>@Html.ActionLink("申込検索", "List", "Home")</li>
    <li>@Html.ActionLink("CSVダウンロード", "Download", "Home")</li>
    <li>@Html.ActionLink("ユーザー管理", "UserManager", "User")</li>
    <li>@Html.ActionLink("ログ参照", "LogMain", "Log")</li>
    <li>@Html.ActionLink("パスワード変更", "PasswordChange", "Account")</li>
    <li>@Html.ActionLink("ログオフ", "LogOff", "Account")</li>
    <li>@Html.ActionLink("ログイン", "LogOn", "Account")</li>
    <li>@Html.ActionLink("このシステムについて", "About", "Home")</li>
</ul>
