@Code
    ViewData("Title") = "メンテナンス中"
End Code
<h2>メンテナンス中</h2>
<p>ただいまメンテナンス中です。しばらくしてから再度アクセスしてください。</p>
<p>@Html.ActionLink("ログイン画面へ", "LogOn", "Account")</p>
