<%@ Application Inherits="dalsaNix.Global_asax" Language="C#" %>
