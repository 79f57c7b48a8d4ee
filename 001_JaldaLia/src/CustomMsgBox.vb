''' <summary>
''' Relabels the buttons of the next message box. The box keeps its own buttons, so each button
''' still returns the MsgBoxResult of its place: {"Cancel", "Reboot"} on vbYesNo returns No for
''' "Reboot". The message box is a managed form here (Mono); a box that is not, or a box with
''' fewer buttons than names, is left as it is.
''' </summary>
Friend Class CustomMsgBox

    Private Shared patchTimer As Timer

    ''' <summary>
    ''' Call on the UI thread right before MsgBox. Nothing leaves the usual labels. The timer
    ''' ticks inside the message box's modal loop and gives up after about one second.
    ''' </summary>
    Public Shared Sub PatchMsgBox(buttonNames As String())
        If patchTimer IsNot Nothing Then
            patchTimer.Dispose()
            patchTimer = Nothing
        End If
        If buttonNames Is Nothing OrElse buttonNames.Length = 0 Then
            Exit Sub
        End If

        Dim formsBefore As New List(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim ticks As Integer = 0
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   ticks += 1
                                   Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) Not formsBefore.Contains(f) AndAlso f.GetType.Name.Contains("MessageBox"))
                                   If box IsNot Nothing Then
                                       ' Buttons from left to right are the buttons in the order of the style.
                                       Dim buttons As List(Of Button) = box.Controls.OfType(Of Button).OrderBy(Function(b) b.Left).ToList
                                       If buttons.Count >= buttonNames.Length Then
                                           For i = 0 To buttonNames.Length - 1
                                               buttons(i).Text = buttonNames(i)
                                           Next
                                       End If
                                   End If
                                   If box IsNot Nothing OrElse ticks >= 50 Then
                                       timer.Dispose()
                                       If patchTimer Is timer Then patchTimer = Nothing
                                   End If
                               End Sub
        patchTimer = timer
        timer.Start()
    End Sub

End Class
