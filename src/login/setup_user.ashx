<%@ WebHandler Class="Sydavia.setup_user" %>
