<%@ Page AutoEventWireup="false" Inherits="ReportPortalSDK.ReportList" %>
<html>
<head><title>Reports</title>
<script type="text/javascript">
function GetReport(reportId, viewMode) {
  location.href = "../ReportPortal/report.aspx?reportId=" + reportId + "&viewMode=" + viewMode + "&token=<%= GetToken(1) %>";
}
</script>
</head>
<body>
<%= GetReportList() %>
</body>
</html>
