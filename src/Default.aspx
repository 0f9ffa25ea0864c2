<%@ Page Language="VB" AutoEventWireup="false" CodeFile="Default.aspx.vb" Inherits="streaming_a_Default" %>
<!DOCTYPE html>
<html>
<head><title>Music</title></head>
<body>
<% writeBlocks() %>
<script>
var ids = [<% writeIDS() %>];
var layout = [<% writeLayout(2) %>];
</script>
</body>
</html>
