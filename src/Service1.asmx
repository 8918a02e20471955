<%@ WebService Language="vb" CodeBehind="Service1.asmx.vb" Class="WSWeblaudos.Service1" %>
