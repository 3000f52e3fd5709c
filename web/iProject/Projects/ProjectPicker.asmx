<%@ WebService Language="vb" Class="iProject.ProjectPicker" %>
