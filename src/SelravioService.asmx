<%@ WebService Language="vb" CodeBehind="SelravioService.asmx.vb" Class="CyleRen.SelravioService" %>
