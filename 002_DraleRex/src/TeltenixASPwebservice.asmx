<%@ WebService Class="OscarService.TeltenixASPwebservice" %>
