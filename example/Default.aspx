<%@ Page Language="C#" Inherits="TALDELIX.Web.WebControl.Example.DefaultPage" %>
<%@ Register Assembly="TALDELIX.Web.WebControl.PopCalendar.Net.2008" Namespace="TALDELIX.Web.WebControl" TagPrefix="tdx" %>
<!DOCTYPE html>
<html>
<head><title>PopCalendar example</title></head>
<body>
<form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<h1>PopCalendar example</h1>

<p>Start date: required, from today up to the end date, no weekends and no holidays (Carnival and Good Friday
are holidays; see TALDELIX.PopCalendar2008.Special.Days.xml for the others).<br />
<asp:TextBox ID="StartDate" runat="server" />
<tdx:PopCalendar ID="StartCalendar" runat="server" Control="StartDate" Format="dd mm yyyy" Separator="/"
  RequiredDate="true" SelectWeekend="false" ShowCarnival="Holiday" ShowGoodFriday="Holiday" SelectHoliday="false"
  From-Today="true" To-Control="EndDate" />
<tdx:PopCalendarMessageContainer ID="StartMessage" runat="server" Calendar="StartCalendar" />
</p>

<p>End date: <asp:TextBox ID="EndDate" runat="server" />
<tdx:PopCalendar ID="EndCalendar" runat="server" Control="EndDate" Format="dd mmm yyyy" Separator="-" /></p>

<p>A calendar with no text box (it keeps the date in a hidden buffer box and posts back when a day is picked):
<tdx:PopCalendar ID="BufferCalendar" runat="server" AutoPostBack="True" />
<asp:Label ID="BufferResult" runat="server" EnableViewState="false" /></p>

<asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
<p>In an UpdatePanel: <asp:TextBox ID="PanelDate" runat="server" />
<tdx:PopCalendar ID="PanelCalendar" runat="server" Control="PanelDate" /></p>
</ContentTemplate></asp:UpdatePanel>

<p><asp:Button ID="Submit" runat="server" Text="Submit" /></p>
<p><asp:Label ID="Result" runat="server" EnableViewState="false" /></p>
</form>
</body>
</html>
