Imports Xamarin.Forms

Public Class SOLRIFENTimer
    Public Interval As Integer
    Public Event Tick(sender As Object, e As Object)
    Private mbTimerRun As Boolean = False


    Public Sub StopTimer()

        mbTimerRun = False

    End Sub

    Public Sub StartTimer()

        mbTimerRun = True

        ' Device.StartTimer repeats while the callback returns True. After StopTimer, the tick
        ' already scheduled still fires once before the loop ends.
        Device.StartTimer(TimeSpan.FromMilliseconds(Interval), Function()

                                                                   RaiseEvent Tick(Me, Nothing)

                                                                   Return mbTimerRun

                                                               End Function)

    End Sub

End Class
