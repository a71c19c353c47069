<%@ Page AutoEventWireup="false" Inherits="Certificates" %>
<!DOCTYPE html>
<html><head><title>Certificates</title></head><body></body></html>
