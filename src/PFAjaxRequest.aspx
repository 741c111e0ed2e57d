<%@ Page AutoEventWireup="false" Inherits="PFAjaxRequest" %>
