<%@ Control Language="C#" %>
<div class="ProductPreview"><b><%# Eval("ProductName") %></b> <%# Eval("ProductPrice", "{0:0.00}") %> USD</div>
