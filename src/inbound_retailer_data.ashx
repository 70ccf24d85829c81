<%@ WebHandler Class="Sydavia.inbound_retailer_data" %>
