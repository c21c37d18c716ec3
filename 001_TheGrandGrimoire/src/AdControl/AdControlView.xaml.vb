Imports Xamarin.Forms

Namespace AdControl
Public Class AdControlView
    Inherits View

    ''' <summary>
    ''' Standardbanner is value 0, so it is the size a new view gets until Size is set.
    ''' </summary>
    Public Enum Sizes
        'http://developer.android.com/reference/com/google/android/gms/ads/AdSize.html
        Standardbanner

        'documentation tells us to avoid massive banner ads
        LargeBanner

        'This is what we should use for our banner
        MediumRectangle
        FullBanner
        Leaderboard

        'A good one for tablets and phones
        SmartBannerPortrait

    End Enum


    Public Property Size As Sizes

    Public Sub New()
        ' The accent colour makes the placeholder's area visible even though the view draws
        ' nothing else.
        BackgroundColor = Color.Accent
    End Sub
End Class
End Namespace
