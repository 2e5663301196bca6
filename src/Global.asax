<%@ Application Inherits="CylaTia.Clients.WebMail.Global_WebMail" %>
