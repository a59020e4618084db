Public Class WebForm2
    Inherits System.Web.UI.Page

    Protected WithEvents msg As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents go As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents txtComments As HtmlComments
    Protected WithEvents InfoPanel As System.Web.UI.WebControls.Panel


#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        txtComments = New HtmlComments
        Me.InfoPanel.Controls.Add(Me.txtComments)
        Me.InfoPanel.Visible = True
        msg.InnerText = Me.Page.ClientTarget.ToString
    End Sub

    Private Sub go_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles go.ServerClick
        msg.InnerText = txtComments.Value
    End Sub
    Protected Class HtmlComments
        Inherits System.Web.UI.HtmlControls.HtmlTextArea
        Public Sub New()
            Me.Rows = 10
            Me.Cols = 50
            Me.Value = "Enter your comments here"

        End Sub
    End Class
End Class
