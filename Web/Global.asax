<%@ Application Inherits="OBRIVIA.WebStart.Global" Language="C#" %>
