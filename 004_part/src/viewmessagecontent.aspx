<%@ Page AutoEventWireup="false" Inherits="viewmessagecontent" %>
