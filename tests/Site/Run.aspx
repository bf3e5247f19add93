<%@ Page Inherits="EldaFen.Web.Tests.RunPage" %>
