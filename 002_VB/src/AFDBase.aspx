<%@ Page Language="C#" %>
<html>
<head><title>ActiveFile: files in the database</title></head>
<body>
  <form method="post" enctype="multipart/form-data" action="UploadDB.aspx?ACTION=POST">
    <input type="file" name="FILE" /> <input type="submit" value="Store in the database" />
  </form>
  <form method="get" action="UploadDB.aspx">
    <input type="hidden" name="ACTION" value="BLOB" />
    <input type="text" name="FILE" /> <input type="submit" value="Get from the database" />
  </form>
</body>
</html>
