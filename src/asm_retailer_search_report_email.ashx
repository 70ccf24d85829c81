<%@ WebHandler Class="Sydavia.asm_retailer_search_report_email" %>
