<%@ Page AutoEventWireup="false" Inherits="getlyncmessage" %>
