<%@ Application Language="vb" Inherits="SearchControlSample.Global" %>
