<%@ Page AutoEventWireup="false" Inherits="getfolders" %>
