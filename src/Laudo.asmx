<%@ WebService Language="vb" CodeBehind="Laudo.asmx.vb" Class="WSWeblaudos.Laudo" %>
