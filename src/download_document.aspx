<%@ Page Inherits="Sydavia.download_document" AutoEventWireup="false" %>
<form id="form1" runat="server"><asp:PlaceHolder ID="ph_pdf_not_found" runat="server" Visible="false"><p>The document could not be found.</p></asp:PlaceHolder></form>
