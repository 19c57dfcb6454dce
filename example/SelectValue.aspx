<%@ Page Inherits="DalnoTixExample.SelectValuePage" AutoEventWireup="false" %>
<%@ Register Assembly="DalnoTix" Namespace="DalnoTix" TagPrefix="dx" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>Выбор значения</title></head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="hidTag" runat="server" />
<input type="hidden" id="hidSubTableTab" name="hidSubTableTab" />
<dx:MyDataGrid ID="Grid1" runat="server" ChooseMode="true" RecordSelectors="true" RecordCountVisible="true" />
</form>
</body>
</html>
