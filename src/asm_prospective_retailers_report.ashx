<%@ WebHandler Class="Sydavia.asm_prospective_retailers_report" %>
