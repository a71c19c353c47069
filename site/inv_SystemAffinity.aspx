<%@ Page AutoEventWireup="false" Inherits="INV_SystemAffinity" %>
<!DOCTYPE html>
<html><head><title>inv_SystemAffinity</title></head><body><form id="form1" runat="server"></form></body></html>
