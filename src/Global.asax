<%@ Application Inherits="XLBulkUpload.Global" %>
