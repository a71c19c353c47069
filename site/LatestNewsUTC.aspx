<%@ Page AutoEventWireup="false" Inherits="LatestNewsUTC" %>
<!DOCTYPE html>
<html><head><title>LatestNewsUTC</title></head><body><form id="form1" runat="server"></form></body></html>
