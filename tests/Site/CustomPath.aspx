<%@ Page Language="C#" Inherits="TALDELIX.Web.WebControl.Tests.CustomPathPage" %>
<%@ Register Assembly="TALDELIX.Web.WebControl.PopCalendar.Net.2008" Namespace="TALDELIX.Web.WebControl" TagPrefix="tdx" %>
<html><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:TextBox ID="TextBox1" runat="server" />
<tdx:PopCalendar ID="PopCalendar1" runat="server" Control="TextBox1" />
</form></body></html>
