<%@ Page %>
<!DOCTYPE html>
<html>
<head><title>Sign-in failed</title></head>
<body>
    <p>The sign-in response could not be validated.</p>
    <p><a href="/">Back to the sign-in page</a></p>
</body>
</html>
