<%@ WebHandler Language="VB" CodeBehind="LorroZa\Uploads.ashx.vb" Class="LorroZa.Uploads" %>
