@ModelType DBModelMstUser
@Code
    ViewData("Title") = "ユーザ管理"
End Code
<h2>ユーザ管理</h2>
@Using Html.BeginForm()
    @<div>
    オペレータID @Html.TextBox("operator_id", ViewData("operator_id_value"))
    <input type="submit" name="button" value="検索" />
    <input type="submit" name="button" value="新規登録" />
    @If Model IsNot Nothing Then
        @<table border="1">
        <tr><th>オペレータID</th><th>オペレータ名</th><th>ロール</th><th>作成日</th><th>無効</th><th>ロック</th><th></th></tr>
        @For Each u In Model.UserData
            @<tr><td>@u.OPERATOR_ID</td><td>@u.OPERATOR_NAME</td><td>@u.ROLE</td>
            <td>@u.DATE_CREATED.ToString("yyyy/MM/dd")</td><td>@(If(u.DISABLED, "無効", ""))</td><td>@(If(u.LOCK, "ロック", ""))</td>
            <td>@Html.ActionLink("編集", "EditUser", New With {.id = u.OPERATOR_ID}) @Html.ActionLink("パスワード変更", "PasswordChange", New With {.id = u.OPERATOR_ID})</td></tr>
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
