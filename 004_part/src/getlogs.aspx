<%@ Page AutoEventWireup="false" Inherits="getlogs" %>
