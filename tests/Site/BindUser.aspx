<%@ Page Inherits="EldaFen.Web.Tests.TestPage" %>
<html><body><form id="form1" runat="server">
<ef:MembershipManager ID="mm" runat="server" MembershipRole="" BindToUserID="true" />
<asp:Literal ID="events" runat="server" EnableViewState="false" />
</form></body></html>
