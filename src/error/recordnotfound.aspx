<%@ Page Language="C#" %>
<!DOCTYPE html>
<html><head><title>Error</title></head><body><p>The record you asked for could not be found.</p></body></html>
