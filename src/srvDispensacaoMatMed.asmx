<%@ WebService Language="VB" CodeBehind="srvDispensacaoMatMed.asmx.vb" Class="DispensacaoWS.srvDispensacaoMatMed" %>
