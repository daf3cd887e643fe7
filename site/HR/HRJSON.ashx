<%@ WebHandler Language="VB" Class="HR.HRJSON" %>
