'The menu bar of the page; nothing calls its members
Partial Public Class UserControl_Menu
    Inherits System.Web.UI.UserControl
End Class
