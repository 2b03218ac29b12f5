<%@ WebService Language="C#" Class="ResvFunc" %>
