<%@ Page Inherits="DalnoTixExample.DefaultPage" AutoEventWireup="false" %>
<%@ Register Assembly="DalnoTix" Namespace="DalnoTix" TagPrefix="dx" %>
<!DOCTYPE html>
<html>
<head runat="server">
<meta charset="utf-8" />
<title>DalnoTix</title>
<script type="text/javascript">
// Page functions that the editors' input helpers call (MyBox DefaultValueDef and EditMask).
function CheckDefaultValue(el) {
    if (el.value == '') el.value = el.getAttribute('DefaultValueDef');
}
function CheckEditMask(el) {
    var sMask = el.title.replace('Маска ввода: ', ''), s = el.value, bOk = (s == '' || s.length == sMask.length);
    for (var i = 0; bOk && i < s.length; i++) bOk = (sMask.charAt(i) == '0') ? /\d/.test(s.charAt(i)) : s.charAt(i) == sMask.charAt(i);
    el.style.color = bOk ? '' : 'Red';
}
</script>
</head>
<body>
<form id="form1" runat="server" enctype="multipart/form-data">
<input type="hidden" id="hidCommon" runat="server" />
<input type="hidden" id="hidTag" name="hidTag" />
<input type="hidden" id="hidSubTableTab" name="hidSubTableTab" />
<dx:MyDataGrid ID="Grid1" runat="server" RecordSelectors="true" RecordCountVisible="true" SumColumns="Amount" />
<asp:PlaceHolder ID="phBoxes" runat="server" />
<asp:Label ID="lblMessage" runat="server" />
<asp:Label ID="lblValues" runat="server" />
<dx:SSProgressBar ID="Progress1" runat="server" Width="300px" />
</form>
</body>
</html>
