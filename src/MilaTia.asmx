<%@ WebService Language="VB" Class="MilaTia.MilaTia" %>
