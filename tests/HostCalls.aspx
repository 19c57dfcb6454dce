<%@ Page Inherits="DalnoTix.Tests.HostCallsPage" AutoEventWireup="false" %>
<%@ Register Assembly="DalnoTix" Namespace="DalnoTix" TagPrefix="dx" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>Host calls</title></head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="hidCommon" runat="server" />
<input type="hidden" id="hidTag" name="hidTag" />
<input type="hidden" id="hidSubTableTab" name="hidSubTableTab" />
<dx:MyDataGrid ID="Grid1" runat="server" RecordSelectors="true" />
<asp:PlaceHolder ID="phBoxes" runat="server" />
<asp:PlaceHolder ID="phRuleBoxes" runat="server" />
<asp:Label ID="lblMessage" runat="server" />
<asp:Label ID="lblValues" runat="server" />
<dx:SSProgressBar ID="Progress1" runat="server" />
</form>
</body>
</html>
