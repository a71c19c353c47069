<%@ Page AutoEventWireup="false" Inherits="CERTREQ" %>
<!DOCTYPE html>
<html><head><title>CERTREQ</title></head><body><form id="form1" runat="server"></form></body></html>
