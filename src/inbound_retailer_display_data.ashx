<%@ WebHandler Class="Sydavia.inbound_retailer_display_data" %>
