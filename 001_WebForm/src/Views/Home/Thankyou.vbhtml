@Code
    ViewData("Title") = "受付完了"
End Code
<h2>受付完了</h2>
<p>お申し込みを受け付けました。受付番号は <strong id="request_no">@ViewData("RequestNo")</strong> です。</p>
