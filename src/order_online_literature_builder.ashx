<%@ WebHandler Class="Sydavia.order_online_literature_builder" %>
