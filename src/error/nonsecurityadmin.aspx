<%@ Page Language="C#" %>
<!DOCTYPE html>
<html><head><title>Error</title></head><body><p>You are not a security administrator with the permissions to use this page.</p></body></html>
