<%@ Page Inherits="CylaTia.Clients.WebMail._default1" AutoEventWireup="false" %>
