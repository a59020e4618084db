<%@ WebService Language="C#" Class="PriviRex.EducationService" %>
