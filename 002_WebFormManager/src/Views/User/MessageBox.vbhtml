@Code
    ViewData("Title") = ViewData("MessagaBoxTitle")
End Code
<h2>@ViewData("MessagaBoxTitle")</h2>
@Using Html.BeginForm()
    @<div>
    <p>@ViewData("MessageBoxMessage")</p>
    <input type="submit" name="button" value="OK" />
    </div>
End Using
