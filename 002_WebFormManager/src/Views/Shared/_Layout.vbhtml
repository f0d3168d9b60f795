<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>@Util.GetSiteLabel() @ViewData("Title")</title>
</head>
<body>
    @RenderBody()
</body>
</html>
