<%@ WebHandler Language="VB" Class="HR.PVJSON" %>
