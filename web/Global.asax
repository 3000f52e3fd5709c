<%@ Application Language="vb" Inherits="iProject.Global_asax" %>
