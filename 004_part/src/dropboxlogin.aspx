<%@ Page AutoEventWireup="false" Inherits="dropboxlogin" %>
