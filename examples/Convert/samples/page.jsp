<%@ page language="java" contentType="text/html; charset=UTF-8" %>
<%@ page import="java.util.Date" %>
<%@ taglib uri="bitld" prefix="bi" %>
<%-- Sales overview: a table on one data provider, with the report date --%>
<% String title = "Sales overview"; String cssClass = "report"; %>
<html>
<head>
<title><%= title %></title>
</head>
<body>
<div class="<%= cssClass %>">
<% if (request.getParameter("debug") != null) { %>
<p>Generated at <%= new Date() %></p>
<% } %>
<bi:QUERY_VIEW_DATA_PROVIDER name="DP_1">
<bi:INITIAL_STATE type="CHOICE" value="QUERY">
<bi:QUERY value="ZSALES_Q001" text="Sales by region" />
</bi:INITIAL_STATE>
</bi:QUERY_VIEW_DATA_PROVIDER>
<bi:ANALYSIS_ITEM name="TABLE_1" designheight="300" designwidth="600">
<bi:DATA_PROVIDER_REF value="DP_1" />
</bi:ANALYSIS_ITEM>
</div>
</body>
</html>
