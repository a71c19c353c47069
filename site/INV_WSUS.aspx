<%@ Page AutoEventWireup="false" Inherits="INV_WSUS" %>
<!DOCTYPE html>
<html><head><title>INV_WSUS</title></head><body><form id="form1" runat="server"></form></body></html>
