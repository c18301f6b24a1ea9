Namespace MinoLix.Web.UI
    ''' <summary>
    ''' Empty page base class that adds nothing to System.Web.UI.Page.
    ''' </summary>
    Public Class BasePage
        Inherits System.Web.UI.Page
    End Class
End Namespace

Namespace MinoLix.Web.Presenters
    Public Class ReceiptPresenter
    End Class
End Namespace

Namespace MinoLix.Web
    Public Interface IReceiptViewImpression
        WriteOnly Property AdImpression As Boolean
    End Interface

    ''' <summary>
    ''' Records each ad impression or click as one line of App_Data/AdImpressions.csv and tells the view
    ''' whether the line was written.
    ''' </summary>
    Public Class ImpressionPresenter
        ''' <summary>
        ''' Receives the outcome of each AddAdImpression call; it is set on success and on failure
        ''' alike.
        ''' </summary>
        Private view As IReceiptViewImpression

        Public Sub New(view As IReceiptViewImpression)
            Me.view = view
        End Sub

        Public Sub AddAdImpression(adId As Short, text As String, url As String, imageName As String, impressions As Integer, clicks As Integer)
            Try
                ' MapPath needs a live HttpContext, so this runs only inside a request. The values
                ' are joined as written with no quoting, then a round-trip UTC timestamp ends the
                ' line, giving for instance
                ' "...,michhome.aspx,ObsaliaReview256x163.jpg,1,0,<timestamp>".
                IO.File.AppendAllText(HttpContext.Current.Server.MapPath("~/App_Data/AdImpressions.csv"),
                    String.Join(",", adId, text, url, imageName, impressions, clicks, DateTime.UtcNow.ToString("o")) & vbCrLf)
                view.AdImpression = True
            Catch ex As Exception
                ' Any exception lands here and is discarded, including a null HttpContext or a log
                ' path that is a directory. The caller learns of it only through this False.
                view.AdImpression = False
            End Try
        End Sub
    End Class

    Public Class DeviceDetector
        Public Function IsMobileDevice(userAgent As String) As Boolean
            ' A Nothing agent makes Regex.IsMatch throw ArgumentNullException. Matching ignores
            ' case, and the bare "Mobile" alternative catches many agents the named devices miss.
            Return Regex.IsMatch(userAgent, "iPhone|iPad|iPod|Android|Windows Phone|IEMobile|Opera Mini|Mobile|BlackBerry|Kindle|Silk", RegexOptions.IgnoreCase)
        End Function
    End Class
End Namespace

Public Class ProfileCommon
    Inherits System.Web.Profile.ProfileBase
End Class
