@Code
    ViewData("Title") = "住所検索"
End Code
<span id="postal_address1">@ViewData("postal_address1_value")</span><span id="postal_address2">@ViewData("postal_address2_value")</span><span id="postal_address3">@ViewData("postal_address3_value")</span>
