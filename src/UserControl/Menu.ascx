<%@ Control Language="C#" Inherits="UserControl_Menu" %>
<div class="menu">Inventory &raquo; Request Document</div>
