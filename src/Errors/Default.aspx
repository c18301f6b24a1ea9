<%@ Page %>
<!DOCTYPE html>
<html><head><title>Error</title></head>
<body><p>Sorry, something went wrong. Please try again later.</p></body></html>
