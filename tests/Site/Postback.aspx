<%@ Page Language="C#" Inherits="TALDELIX.Web.WebControl.Tests.PostbackPage" %>
<%@ Register Assembly="TALDELIX.Web.WebControl.PopCalendar.Net.2008" Namespace="TALDELIX.Web.WebControl" TagPrefix="tdx" %>
<html><body><form id="form1" runat="server">
<tdx:PopCalendar ID="PopCalendar3" runat="server" AutoPostBack="True" Format="yyyy mm dd" />
<asp:TextBox ID="TextBox1" runat="server" />
<tdx:PopCalendar ID="PopCalendar1" runat="server" Control="TextBox1" />
<asp:Button ID="Submit" runat="server" Text="Submit" />
<asp:Label ID="Result" runat="server" EnableViewState="false" />
</form></body></html>
