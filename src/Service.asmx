<%@ WebService Language="VB" CodeBehind="Service.asmx.vb" Class="ws_Authentication.Service" %>
