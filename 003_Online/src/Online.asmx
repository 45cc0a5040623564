<%@ WebService Language="C#" Class="Online.Online" %>
