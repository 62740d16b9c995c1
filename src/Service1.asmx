<%@ WebService Language="VB" CodeBehind="Service1.asmx.vb" Class="VelriNor.Service1" %>
