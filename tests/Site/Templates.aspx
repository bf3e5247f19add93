<%@ Page Inherits="EldaFen.Web.Tests.TestPage" %>
<html><body><form id="form1" runat="server">
<ef:MembershipManager ID="mm" runat="server" MembershipRole="">
  <SummaryTemplate>
    <asp:Panel ID="SummaryPanel" runat="server">Page summary of <asp:Label ID="UserNameLabel" runat="server" />
      <asp:LinkButton ID="ChangeEmailLinkButton" runat="server" Text="new address" CausesValidation="false" /></asp:Panel>
  </SummaryTemplate>
</ef:MembershipManager>
<asp:Literal ID="events" runat="server" EnableViewState="false" />
</form></body></html>
