<%@ Application Language="C#" Inherits="SSPR.Global_asax" %>
