' Flips the shared pause flag and pauses or resumes each bot's recorded playback, restarting its
' lap timer on resume.
Imports GTA
Module RRR_Playback
    Public Sub toggleAllRRRPause()

        RRRBot.IS_PAUSED = Not RRRBot.IS_PAUSED



        Dim i As Integer = 0


        ' i tracks the position in REC_CAR2 and advances for every vehicle, existing or not, so
        ' BOT_RRR_ID(i) stays matched to its car.
        For Each tveh As Vehicle In RRRBot.REC_CAR2

            If Game.Exists(tveh) Then
                If Native.[Function].Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR",
                                                    tveh, RRR_Common.BOT_RRR_ID(i)) Then


                    If (RRRBot.IS_PAUSED) Then Native.[Function].Call("PAUSE_PLAYBACK_RECORDED_CAR", tveh)
                    If (Not RRRBot.IS_PAUSED) Then Native.[Function].Call("UNPAUSE_PLAYBACK_RECORDED_CAR", tveh)

                    If (Not RRRBot.IS_PAUSED) Then
                        ' Lap start times are stored one slot ahead of the bot index.
                        RRR_Common.LAP_START_TIME(i + 1) = Common.getTimerA()
                    End If


                End If


            Else
                Game.Console.Print("Error. Bot " & i & " is not  playing record num: " & RRR_Common.BOT_RRR_ID(i))
            End If
            i = i + 1
        Next

    End Sub
End Module
