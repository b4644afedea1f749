<%@ Application Language="C#" Inherits="ZalveZo.Global" %>
