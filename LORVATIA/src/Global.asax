<%@ Application Inherits="LORVATIA.WebApiApplication" Language="C#" %>
