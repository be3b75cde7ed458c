<%@ Page Language="C#" Inherits="PELVIFEN.Web.WebForm1" %>
