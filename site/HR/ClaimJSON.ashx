<%@ WebHandler Language="VB" Class="HR.ClaimJSON" %>
