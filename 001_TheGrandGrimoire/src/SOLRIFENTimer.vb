Imports Xamarin.Forms

Public Class SOLRIFENTimer
    Public Interval As Integer
    Public Event Tick(sender As Object, e As Object)
    Private mbTimerRun As Boolean = False
    Private miTimerLoop As Integer = 0


    Public Sub StopTimer()

        mbTimerRun = False

    End Sub

    Public Sub StartTimer()

        mbTimerRun = True
        miTimerLoop += 1
        Dim iTimerLoop As Integer = miTimerLoop

        ' Device.StartTimer repeats while the callback returns True. After StopTimer, the tick
        ' already scheduled still fires once before the loop ends, unless StartTimer has begun a
        ' new loop, which then runs alone.
        Device.StartTimer(TimeSpan.FromMilliseconds(Interval), Function()

                                                                   If iTimerLoop <> miTimerLoop Then Return False
                                                                   RaiseEvent Tick(Me, Nothing)

                                                                   Return mbTimerRun

                                                               End Function)

    End Sub

End Class
