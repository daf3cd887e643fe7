<%@ WebHandler Language="VB" Class="HR.HRImage" %>
