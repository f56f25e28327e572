<%-- Stand-in for the product's MetaInfoService web service; the class is in EnterpriseWS.dll (stubs/EnterpriseWS). --%>
<%@ WebService Language="VB" Class="EnterpriseWS.MetaInfoService" %>
