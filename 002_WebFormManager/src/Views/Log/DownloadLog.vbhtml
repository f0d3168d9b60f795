@ModelType DBModelDownloadLog
@Code
    ViewData("Title") = "ダウンロードログ"
End Code
<h2>ダウンロードログ</h2>
@Using Html.BeginForm()
    @<div>
    @Html.ValidationSummary()
    オペレータID @Html.TextBox("operator_id", ViewData("operator_id_value"))
    日付 @Html.TextBox("from_log_date", ViewData("from_log_date_value")) ～ @Html.TextBox("to_log_date", ViewData("to_log_date_value")) (YYYY/MM/DD)
    <input type="submit" name="button" value="検索" />
    @If Model IsNot Nothing Then
        @<table border="1">
        <tr><th>日時</th><th>オペレータID</th><th>ファイル名</th><th>件数</th><th>IPアドレス</th></tr>
        @For Each r In Model.DownloadLog
            @<tr><td>@r.DOWNLOAD_DATE.ToString("yyyy/MM/dd HH:mm:ss")</td><td>@r.OPERATOR_ID</td><td>@r.DOWNLOAD_FILENAME</td><td>@r.DOWNLOAD_COUNT</td><td>@r.IP_ADDRESS</td></tr>
        Next
        </table>
        @If Model.HasPrevPage Then
            @<input type="submit" name="button" value="前頁" />
        End If
        @If Model.HasNextPage Then
            @<input type="submit" name="button" value="次頁" />
        End If
    End If
    </div>
End Using
