<%@ WebService Language="VB" Class="InternalUtility.InternalUtility, InternalUtility" %>
