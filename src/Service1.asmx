<%@ WebService Language="VB" CodeBehind="Service1.asmx.vb" Class="NewWebService.Service1" %>
