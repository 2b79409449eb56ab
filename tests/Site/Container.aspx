<%@ Page Language="C#" %>
<%@ Register Assembly="TALDELIX.Web.WebControl.PopCalendar.Net.2008" Namespace="TALDELIX.Web.WebControl" TagPrefix="tdx" %>
<html><body><form id="form1" runat="server">
<asp:TextBox ID="TextBox1" runat="server" />
<tdx:PopCalendar ID="PopCalendar1" runat="server" Control="TextBox1" />
<asp:TextBox ID="TextBox2" runat="server" />
<tdx:PopCalendar ID="PopCalendar2" runat="server" Control="TextBox2" />
<div id="Named"><tdx:PopCalendarMessageContainer ID="Container1" runat="server" Calendar="PopCalendar1" CenterText="true" /></div>
<div id="Unnamed"><tdx:PopCalendarMessageContainer ID="Container2" runat="server" /></div>
<asp:Button ID="Submit" runat="server" Text="Submit" />
</form></body></html>
