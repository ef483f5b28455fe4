<%@ Page AutoEventWireup="false" Inherits="wedding.default2" %>
<html>
<head><title>Wedding RSVP</title></head>
<body>
<form id="Form1" runat="server">
<h1><asp:Label id="Label6" runat="server">Wedding RSVP</asp:Label></h1>
<p><asp:Label id="lblName" runat="server">Name</asp:Label><br />
<asp:TextBox id="txtName" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="Please enter your name.">*</asp:RequiredFieldValidator></p>
<p><asp:Label id="Label1" runat="server">Address</asp:Label><br />
<asp:TextBox id="txtAddress" runat="server" /></p>
<p><asp:Label id="Label2" runat="server">City</asp:Label><br />
<asp:TextBox id="txtCity" runat="server" /></p>
<p><asp:Label id="Label3" runat="server">Number attending</asp:Label>
<asp:Label id="Label4" runat="server">(0 if you cannot come)</asp:Label><br />
<asp:TextBox id="txtNumberAttending" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtNumberAttending" ErrorMessage="Please enter how many will attend.">*</asp:RequiredFieldValidator>
<asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtNumberAttending" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Please enter a whole number.">*</asp:CompareValidator></p>
<p><asp:Label id="Label5" runat="server">Comments</asp:Label><br />
<asp:TextBox id="txtComments" runat="server" TextMode="MultiLine" MaxLength="512" /></p>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<asp:Button id="btnSubmit" runat="server" Text="Submit" />
</form>
</body>
</html>
