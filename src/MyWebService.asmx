<%@ WebService Language="vb" CodeBehind="MyWebService.asmx.vb" Class="WebService2010Only.MyWebService" %>
