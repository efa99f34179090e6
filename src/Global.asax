<%@ Application Inherits="StudentsAssessment.MvcApplication" Language="C#" %>
