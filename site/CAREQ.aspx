<%@ Page AutoEventWireup="false" Inherits="CAREQ" %>
<!DOCTYPE html>
<html><head><title>CAREQ</title></head><body><form id="form1" runat="server"></form></body></html>
