<%@ Application Inherits="ReportPortalSDK.Global" %>
