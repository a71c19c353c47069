<%@ Page AutoEventWireup="false" Inherits="WritePrivateProfileString" %>
<!DOCTYPE html>
<html><head><title>WritePrivateProfileString</title></head><body><form id="form1" runat="server"></form></body></html>
