<%@ Page AutoEventWireup="false" Inherits="INV_TASKS" %>
<!DOCTYPE html>
<html><head><title>INV_TASKS</title></head><body><form id="form1" runat="server"></form></body></html>
