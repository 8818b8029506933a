<%@ Page Language="C#" %>
<!DOCTYPE html>
<html><head><title>Error</title></head><body><p>There was an error communicating with your Active Directory domain.</p></body></html>
