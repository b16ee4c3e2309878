' Page class with no behavior of its own: Page_Init only calls the empty designer
' InitializeComponent and Page_Load is empty, so no request data is read.
Namespace Computer
Public Class console_head
    Inherits System.Web.UI.Page


#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '将用户代码置于下面，以便初始化页面。
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页面的用户代码
    End Sub

End Class
End Namespace
