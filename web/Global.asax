<%@ Application Inherits="CylaTia.Web.SiteApplication" %>
