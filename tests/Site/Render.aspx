<%@ Page Language="C#" Inherits="TALDELIX.Web.WebControl.Tests.RenderPage" %>
<%@ Register Assembly="TALDELIX.Web.WebControl.PopCalendar.Net.2008" Namespace="TALDELIX.Web.WebControl" TagPrefix="tdx" %>
<html><body><form id="form1" runat="server">
<asp:ScriptManager ID="ScriptManager1" runat="server" />
<asp:TextBox ID="TextBox1" runat="server" />
<tdx:PopCalendar ID="PopCalendar1" runat="server" Control="TextBox1" Format="dd mmm yyyy" Separator="/" Culture="fr-FR"
  DayNameFormat="Full" StartAt="Monday" Weekend="Friday" WeekendDays="3" RequiredDate="true"
  RequiredDateMessage="Need a date" TextMessage="*" InvalidDateMessage="Bad date" HolidayMessage="A holiday"
  WeekendMessage="A weekend" ToolTip="Type [Format]" SelectWeekend="false" SelectHoliday="false" ShowCarnival="Holiday"
  CarnivalText="Carnaval" ShowWeekNumber="true" />
<asp:TextBox ID="TextBox2" runat="server" />
</form></body></html>
