<%@ Application Inherits="WhatIsMyIP.Global" %>
