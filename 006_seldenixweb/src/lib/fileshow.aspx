<%@ Page Language="vb" AutoEventWireup="false" Inherits="seldenix.web.fileshow" %>
