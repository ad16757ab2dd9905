<%@ WebService Class="DraleRex.DraleRex" %>
