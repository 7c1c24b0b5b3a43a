<%@ WebService Class="WhatIsMyIP.AddressInfo" %>
