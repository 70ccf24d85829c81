<%@ WebHandler Class="Sydavia.delete_expired_prospective_retailers" %>
