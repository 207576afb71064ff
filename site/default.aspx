<%@ Page Inherits="_Default" AutoEventWireup="false" %>
