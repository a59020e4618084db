''' <summary>
''' Drives two dependent drop-down lists. On the first request, the genus list is filled, and the
''' species list and link are hidden. Every postback makes both visible again in Page_Load. The
''' SelectedIndexChanged handler then runs after Load: it refills species and sets the link text and
''' URL for index 1 or 2. For the "Pick One" entry it hides them again, overriding Load. This relies
''' on lstGenus posting back when its selection changes.
''' </summary>
Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lstSpecies As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstGenus As System.Web.UI.WebControls.DropDownList

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Not IsPostBack Then
            lstGenus.Items.Add("Pick One")
            lstGenus.Items.Add("Tyrannosaurus")
            lstGenus.Items.Add("Triceratops")
            lstSpecies.Visible = False
            HyperLink1.Target = "_blank"
            HyperLink1.Visible = False

        Else
            lstSpecies.Visible = True
            HyperLink1.Visible = True

        End If
    End Sub

    Private Sub lstGenus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstGenus.SelectedIndexChanged
        Dim intGenus As Integer = lstGenus.SelectedIndex

        lstSpecies.Items.Clear()

        Select Case intGenus
            Case 1
                lstSpecies.Items.Add("T. rex")
                lstSpecies.Items.Add("T. lancensis")
                HyperLink1.Text = "Go T.Rex"
                HyperLink1.NavigateUrl = "http://www.enchantedlearning.com/subjects/dinosaurs/dinos/Trex.shtml"
            Case 2
                lstSpecies.Items.Add("Triceratops horridus")
                lstSpecies.Items.Add("Triceratops ingus")
                HyperLink1.Text = "Go Triceratops"
                HyperLink1.NavigateUrl = "http://www.enchantedlearning.com/subjects/dinosaurs/dinos/Triceratops.shtml"
            Case Else
                HyperLink1.Visible = False
                lstSpecies.Visible = False
        End Select

    End Sub
End Class
