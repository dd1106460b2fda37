' player.exe: stands in for the unit's media player, which the app's video item starts with two
' fields of a video's name: "<3rd> <2nd>" for \SDMemory\Multimedia\<1st>_<2nd>_<3rd>_<title>.wmv.
' It finds that video and shows its title full screen (it decodes no video); a key or a touch ends it.
Module Player
    Sub Main(args As String())
        Dim title = String.Join(" ", args)
        If args.Length = 2 AndAlso Directory.Exists("\SDMemory\Multimedia\") Then
            For Each f In Directory.GetFiles("\SDMemory\Multimedia\", "*_" & args(1) & "_" & args(0) & "_*.wmv")
                title = Path.GetFileNameWithoutExtension(f).Split("_"c)(3)
            Next
        End If
        Dim w As New Form With {.Text = "player " & title, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = Screen.PrimaryScreen.Bounds, .BackColor = Color.Black, .KeyPreview = True}
        Dim l As New Label With {.Text = title, .Dock = DockStyle.Fill, .ForeColor = Color.White, .TextAlign = ContentAlignment.MiddleCenter}
        w.Controls.Add(l)
        AddHandler w.KeyDown, Sub() w.Close()
        AddHandler l.Click, Sub() w.Close()
        Application.Run(w)
    End Sub
End Module
