<%@ Application Inherits="sr2.Global" %>
