<%@ Page AutoEventWireup="false" Inherits="GetPrivateProfileString" %>
<!DOCTYPE html>
<html><head><title>Get</title></head><body><form id="form1" runat="server"></form></body></html>
