<%@ WebService Language="C#" Class="Online.PeachData" %>
