' Home page that sends mobile browsers to a mobile login page and records banner impressions and
' clicks through an impression presenter. The presenter is built in Init with the page itself as
' its view, so it exists before the Load and click handlers call AddAdImpression. The only way the
' banner flag changes is through the AdImpression setter of the view interface handed to the
' presenter. Both handlers read that flag straight after AddAdImpression to pick where to
' redirect.
Imports MinoLix.Web
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class GarromexHome
    Inherits MinoLix.Web.UI.BasePage
    Implements IReceiptViewImpression
    Implements System.Web.SessionState.IRequiresSessionState

    '''<summary>
    '''btnLogo control.
    '''</summary>
    Protected WithEvents btnLogo As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Label1 control.
    '''</summary>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label2 control.
    '''</summary>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnSubmittedOnline control.
    '''</summary>
    Protected WithEvents btnSubmittedOnline As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''btnSubmittedByMail control.
    '''</summary>
    Protected WithEvents btnSubmittedByMail As Global.System.Web.UI.WebControls.ImageButton

    Private impressionPresenter As ImpressionPresenter
    ''' <summary>
    ''' Starts at 0 on each page instance and becomes 1 once the load-time impression is recorded.
    ''' </summary>
    Private pageLoadCount As Integer = 0
    Private rctPresenter As MinoLix.Web.Presenters.ReceiptPresenter
    ''' <summary>
    ''' False until something assigns it through AdImpression, so an unset flag leads to the
    ''' error-page redirects.
    ''' </summary>
    Private _isBannerTracked As Boolean

    '''<summary>
    '''Profile property.
    '''</summary>
    Protected ReadOnly Property Profile() As ProfileCommon
        Get
            Return CType(Context.Profile, ProfileCommon)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.System.Web.HttpApplication
        Get
            Return MyBase.Context.ApplicationInstance
        End Get
    End Property

    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Passing Me lets the presenter reach the page through IReceiptViewImpression.
        impressionPresenter = New ImpressionPresenter(Me)
    End Sub

    Protected Sub GarromexHome_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Page.Title = System.Configuration.ConfigurationManager.AppSettings("WebSiteName") + "Home Page"

        If Not Page.IsPostBack Then
            ' Detection is skipped whenever the query string has a "mobile" key, so such requests
            ' stay on this page.
            If Request.QueryString("mobile") Is Nothing Then
                If CBool(Request.Browser("IsMobileDevice")) Then
                    ' mobile user agent was detected
                    Response.Redirect("~/mobile/obsalia/login.aspx")
                ElseIf Request.Headers("User-Agent") IsNot Nothing Then
                    ' mobile user agent was not detected by configured rule,
                    ' but DeviceDetector detected it
                    If New DeviceDetector().IsMobileDevice(Request.UserAgent) Then
                        ' Redirect without a second argument ends the response, so the impression
                        ' code below does not run for mobile visitors.
                        Response.Redirect("~/mobile/obsalia/login.aspx")
                    End If
                End If

                If pageLoadCount = 0 Then
                    ' The load-time record passes 1 and 0 as the last two arguments; the click
                    ' handler passes 0 and 1 with the same image name and URL.
                    impressionPresenter.AddAdImpression(1, String.Empty, HttpContext.Current.Request.Url.AbsoluteUri, "ObsaliaReview256x163.jpg", 1, 0)
                    pageLoadCount = 1
                    If Not _isBannerTracked Then
                        ' Passing False lets the page lifecycle finish before the redirect is
                        ' sent.
                        HttpContext.Current.Response.Redirect("~/Errors/Default.aspx", False)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Write-only: the page stores the value and exposes no getter.
    ''' </summary>
    Public WriteOnly Property AdImpression As Boolean Implements IReceiptViewImpression.AdImpression
        Set(ByVal value As Boolean)
            _isBannerTracked = value
        End Set
    End Property

    Protected Sub btnTrackAd_Click(sender As Object, e As ImageClickEventArgs)

        ' The flag is read right after this call, so any value set during AddAdImpression decides
        ' the redirect.
        impressionPresenter.AddAdImpression(1, String.Empty, HttpContext.Current.Request.Url.AbsoluteUri, "ObsaliaReview256x163.jpg", 0, 1)
        If _isBannerTracked Then
            ' False again lets processing continue instead of ending the response at once.
            HttpContext.Current.Response.Redirect("http://www.tirereviews.example/tirereviews", False)
        Else
            HttpContext.Current.Response.Redirect("~/Errors/Default.aspx", False)
        End If

    End Sub
End Class
