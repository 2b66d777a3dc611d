<%@ Page Language="VB" %>
<!DOCTYPE html>
<html>
<head><title>Access denied</title></head>
<body><p>Your account is not a security administrator with access to the error console.</p></body>
</html>
