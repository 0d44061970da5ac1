<%@ Page AutoEventWireup="false" Inherits="getmessage" %>
