<%@ Application Inherits="RenveRioExamples.Global_asax" %>
