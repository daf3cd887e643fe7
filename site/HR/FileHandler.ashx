<%@ WebHandler Language="VB" Class="HR.FileHandler" %>
