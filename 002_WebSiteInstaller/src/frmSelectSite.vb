' Dialog that lists the local IIS web sites and lets the user pick one. On load it walks the W3SVC
' metabase entry, wraps each web server child as a SiteDesc and binds the list to the combo box.
' Next stores the chosen site's id in SelectedSite and returns OK, while Cancel returns Cancel and
' leaves SelectedSite unchanged.
Option Explicit On
Public Class frmSelectSite

    Private mSelectedSite As String

    Public Property SelectedSite() As String
        Get
            Return mSelectedSite
        End Get
        Set(ByVal Value As String)
            mSelectedSite = Value
        End Set
    End Property

    Private Sub frmSelectSite_Load(ByVal sender As Object, ByVal eArgs As EventArgs) Handles MyBase.Load

        Dim VdirRoot As System.DirectoryServices.DirectoryEntry = New System.DirectoryServices.DirectoryEntry("IIS://localhost/W3SVC")
        Dim Site As System.DirectoryServices.DirectoryEntry
        Dim SiteList As ArrayList
        Dim SiteItem As SiteDesc

        SiteList = New ArrayList()

        For Each Site In VdirRoot.Children
            If Site.SchemaClassName = "IIsWebServer" Then
                SiteItem = New SiteDesc(CStr(Site.Properties("ServerComment").Value), Site.Name)
                SiteList.Add(SiteItem)
            End If
            Site.Dispose()
        Next Site
        VdirRoot.Dispose()

        ' DisplayMember and ValueMember must match SiteDesc property names, so the combo shows
        ' each site's name while SelectedValue yields its id.
        cboSites.DataSource = SiteList
        cboSites.DisplayMember = "SiteName"
        cboSites.ValueMember = "SiteId"

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        DialogResult = Windows.Forms.DialogResult.Cancel

        Me.Hide()

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        SelectedSite = CStr(cboSites.SelectedValue)
        DialogResult = Windows.Forms.DialogResult.OK
        Me.Hide()

    End Sub

End Class
