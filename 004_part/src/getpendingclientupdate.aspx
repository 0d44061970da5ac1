<%@ Page AutoEventWireup="false" Inherits="getpendingclientupdate" %>
