<%@ Control Language="C#" %>
<div class="DocumentLink"><a href="<%# Kentico.CMS.CMSControls.CommonControlFunctions.GetUrlForAliasPath(Convert.ToString(Eval("AliasPath")), Eval("UrlPath")) %>"><%# Eval("NodeName") %></a></div>
