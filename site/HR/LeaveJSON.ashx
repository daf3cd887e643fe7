<%@ WebHandler Language="VB" Class="HR.LeaveJSON" %>
