<%@ WebService Class="IPA.IPA" %>
