<%@ Page Inherits="GarromexHome" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server"></head>
<body>
<form runat="server">
<asp:ImageButton ID="btnLogo" runat="server" AlternateText="Garromex" />
<asp:Label ID="Label1" runat="server" Text="Welcome to Garromex rebates." />
<asp:Label ID="Label2" runat="server" Text="How did you submit your receipt?" />
<asp:ImageButton ID="btnSubmittedOnline" runat="server" AlternateText="Submitted online" />
<asp:ImageButton ID="btnSubmittedByMail" runat="server" AlternateText="Submitted by mail" />
<asp:ImageButton ID="btnTrackAd" runat="server" ImageUrl="~/ObsaliaReview256x163.jpg" AlternateText="Tire reviews" OnClick="btnTrackAd_Click" />
</form>
</body>
</html>
