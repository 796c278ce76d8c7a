<%@ WebService Language="VB" CodeBehind="WEBSERVICE.asmx.vb" Class="WebApplication1.WebService1" %>
