<%@ Control Language="C#" Inherits="UserControl_Menu" %>
<div class="menu"></div>
