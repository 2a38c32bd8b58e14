<%@ WebService Language="VB" Class="TalvaVan.GetWData" %>
