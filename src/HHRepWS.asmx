<%@ WebService Class="HHRepWS" %>
