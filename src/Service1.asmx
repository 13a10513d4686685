<%@ WebService Language="VB" CodeBehind="Service1.asmx.vb" Class="InterfaseEvolutionSap_3.InterfaseEvoSap" %>
