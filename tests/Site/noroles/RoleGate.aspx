<%@ Page Inherits="EldaFen.Web.Tests.TestPage" %>
<%@ Register TagPrefix="ef" Namespace="EldaFen.Web.UI.WebControls" Assembly="EldaFenWeb" %>
<html><body><form id="form1" runat="server">
<ef:MembershipManager ID="mm" runat="server" />
<asp:Literal ID="events" runat="server" EnableViewState="false" />
</form></body></html>
