@Code
    ViewData("Title") = ViewData("MessagaBoxTitle")
End Code
<h2>@ViewData("MessagaBoxTitle")</h2>
@Using Html.BeginForm()
    @<p>
        @ViewData("MessageBoxMessage")<br />
        <input type="submit" value="OK" />
    </p>
End Using
