<%@ Page Language="C#" AutoEventWireup="false" Inherits="VB.UploadArchive" %>
