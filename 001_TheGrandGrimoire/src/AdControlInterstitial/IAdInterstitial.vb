Namespace AdControlInterstitial
    ''' <summary>
    ''' Declares two parameterless calls, LoadAd and ShowAd, neither returning a value.
    ''' </summary>
    Public Interface IAdInterstitial
        Sub LoadAd()
        Sub ShowAd()
    End Interface
End Namespace
