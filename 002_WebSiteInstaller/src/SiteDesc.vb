' Holds one web site's display name and identifier as a pair, exposed as properties so a list
' control can bind to them by name.
Option Explicit On
Public Class SiteDesc

    Private mSiteName As String
    Private mSiteId As String

    Public Property SiteName() As String
        Get
            Return mSiteName
        End Get
        Set(ByVal Value As String)
            mSiteName = Value
        End Set
    End Property

    Public Property SiteId() As String
        Get
            Return mSiteId
        End Get
        Set(ByVal Value As String)
            mSiteId = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes the name first and the id second.
    ''' </summary>
    Public Sub New(ByVal SiteName As String, ByVal SiteID As String)

        Me.SiteId = SiteID
        Me.SiteName = SiteName

    End Sub
End Class
