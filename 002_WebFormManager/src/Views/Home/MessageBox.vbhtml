@Code
    ViewData("Title") = ViewData("MessageBoxTitle")
End Code
<h2>@ViewData("MessageBoxTitle")</h2>
@Using Html.BeginForm()
    @<p>
        @ViewData("MessageBoxMessage")<br />
        <input type="submit" value="OK" />
    </p>
End Using
