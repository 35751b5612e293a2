<%@ Application Inherits="DynamicControls.Global" %>
