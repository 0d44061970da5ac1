<%@ Page AutoEventWireup="false" Inherits="getaccountsxml" %>
