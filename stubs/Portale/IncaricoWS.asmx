<%@ WebService Language="VB" Class="Portale.IncaricoWS" %>
