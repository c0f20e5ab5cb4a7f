<%@ Page Language="C#" %>
<html>
<head><title>ActiveFile: upload into your zip archive</title></head>
<body>
  <form method="post" enctype="multipart/form-data" action="UploadArchive.aspx?ACTION=post">
    <input type="file" name="FILE" /> <input type="submit" value="Add to my archive" />
  </form>
</body>
</html>
