@Code
    ViewData("Title") = "このシステムについて"
End Code
<h2>このシステムについて</h2>
<p>申込フォームの申込データを検索・ステータス更新・CSVダウンロードする管理システムです。</p>
<p>@Html.ActionLink("メニューへ", "Index", "Home")</p>
