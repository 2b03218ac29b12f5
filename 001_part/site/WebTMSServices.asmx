<%@ WebService Language="C#" Class="WebTMSServices" %>
