' Loads index,value pairs separated by colons from a text file into SaveValues, playing a sound
' for each pair stored.
Imports GTA.Native
Imports System.IO


Public Class FileIO
    Public Shared Sub readFile(FileName As String)
        Dim tmpContent As String = ""
        If IO.File.Exists(FileName) Then
            tmpContent = IO.File.ReadAllText(FileName)
            ' Without a colon nothing is read and earlier values stay, so a file holding only
            ' "5,1.5" is ignored. Otherwise, all saved values are cleared first.
            If tmpContent.Contains(":") Then
                Dim Expressions As String() = tmpContent.Split(":")
                SaveValues.Release()
                For Each Expression As String In Expressions
                    If Expression.Contains(",") Then
                        Dim Index As Integer = -1
                        Dim Value As Single = 0
                        Dim KeyPair As String() = Expression.Split(",")
                        If KeyPair.Length > 0 Then
                            ' Both fields must be numeric, fields past the second are ignored, and
                            ' index -1 is skipped. So "12,0.5:x,2:40,1" stores two pairs.
                            If IsNumeric(KeyPair(0)) And IsNumeric(KeyPair(1)) Then
                                Index = Integer.Parse(KeyPair(0))
                                Value = Single.Parse(KeyPair(1))
                                If Index <> -1 Then
                                    SaveValues.SaveValue(Index, Value)
                                    [Function].Call("PLAY_SOUND_FRONTEND", -1, "FRONTEND_GRENADE_TIME")
                                End If
                            End If
                        End If
                    End If

                Next
            End If
        End If
    End Sub
End Class
