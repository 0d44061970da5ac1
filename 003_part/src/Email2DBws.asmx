<%@ WebService Class="Email2DBWS" %>
