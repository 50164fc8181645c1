<%@ Application Language="vb" Inherits="seldenix.web.Global" %>
