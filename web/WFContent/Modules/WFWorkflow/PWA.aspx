<%@ Page Language="C#" AutoEventWireup="false" MasterPageFile="~/WFContent/Modules/WFWorkflow/PWA.Master" %>
