<%@ WebService Language="VB" Class="GuiSalvataggioSchedaWS.GuiSalvataggioSchedaWS, GuiSalvataggioSchedaWS" %>
