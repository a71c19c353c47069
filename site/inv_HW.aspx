<%@ Page AutoEventWireup="false" Inherits="INV_HW" %>
<!DOCTYPE html>
<html><head><title>inv_HW</title></head><body><form id="form1" runat="server"></form></body></html>
