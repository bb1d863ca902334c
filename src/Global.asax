<%@ Application Language="C#" Inherits="namecheck.Global_asax" %>
