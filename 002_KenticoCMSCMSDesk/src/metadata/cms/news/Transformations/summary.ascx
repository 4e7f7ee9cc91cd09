<%@ Control Language="C#" %>
<div class="NewsSummary"><b><%# Eval("NewsTitle") %></b> (<%# Eval("NewsReleaseDate", "{0:d}") %>)<br />
  <%# Eval("NewsSummary") %>
</div>
