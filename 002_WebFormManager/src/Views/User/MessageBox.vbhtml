@Code
    ViewData("Title") = ViewData("MessageBoxTitle")
End Code
<h2>@ViewData("MessageBoxTitle")</h2>
@Using Html.BeginForm()
    @<div>
    <p>@ViewData("MessageBoxMessage")</p>
    <input type="submit" name="button" value="OK" />
    </div>
End Using
