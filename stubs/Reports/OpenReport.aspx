<%@ Page AutoEventWireup="false" Inherits="Reports.OpenReport" %>
