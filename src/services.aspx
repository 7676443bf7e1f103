<%@ Page Language="VB" AutoEventWireup="false" CodeFile="services.aspx.vb" Inherits="services" Debug="true" ValidateRequest="false" %>
