<%@ WebHandler Language="vb" Class="iProject.JSON" %>
