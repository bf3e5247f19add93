<%@ Page %>
<%@ Register TagPrefix="ef" Namespace="EldaFen.Web.UI.WebControls" Assembly="EldaFenWeb" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Membership Manager</title></head>
<body>
  <form id="form1" runat="server">
    <ef:MembershipManager ID="MembershipManager1" runat="server" Width="760" />
  </form>
</body>
</html>
