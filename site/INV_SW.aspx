<%@ Page AutoEventWireup="false" Inherits="INV_SW" %>
<!DOCTYPE html>
<html><head><title>INV_SW</title></head><body><form id="form1" runat="server"></form></body></html>
