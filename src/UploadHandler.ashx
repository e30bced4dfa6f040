<%@ WebHandler Language="VB" Class="UploadHandler" %>
