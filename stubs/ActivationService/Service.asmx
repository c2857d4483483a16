<%-- Stands in for the activation web service (the licence server): see Service.vb. --%>
<%@ WebService Class="ActivationService.Service, ActivationService" %>
