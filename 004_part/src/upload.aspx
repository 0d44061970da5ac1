<%@ Page AutoEventWireup="false" Inherits="upload" %>
<html>
<body>
<form method="post" enctype="multipart/form-data">
<input type="file" name="file" /> <input type="submit" value="Upload" />
</form>
<div id="divContent" runat="server"></div>
</body>
</html>
