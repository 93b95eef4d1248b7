<%@ Application Inherits="IPA.Global" %>
