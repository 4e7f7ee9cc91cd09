<%@ Control Language="C#" %>
<div class="NewsPreview">
  <a href="viewDocument.aspx?idpath=<%# Eval("IDPath") %>"><%# Eval("NewsTitle") %></a> (<%# Eval("NewsReleaseDate", "{0:d}") %>)<br />
  <%# Eval("NewsSummary") %>
</div>
