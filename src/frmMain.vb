' Runs a dodging game on an 800 by 600 board: flakes enter at the right edge and drift left while
' the player steers a hand cursor with the mouse. Load asks for a flake count, builds the flake
' array and starts a 33 ms timer. Each tick moves every flake, respawns those leaving the board,
' scores near misses and ends the round on a hit. Paint redraws the scrolling background, flakes,
' cursor and optional guide circle from the shared fields, and both classes hard-code the board
' size.
Imports Un4seen.Bass
Imports pSnowDodger2.Logic.Random

Public Class frmMain
    '/// Constantes et variables ----------------------------------------------------------
    '    Constantes
    Public Const CST_MIN_SNOWFLAKES As Integer = 25
    Public Const CST_MAX_SNOWFLAKES As Integer = 250
    ''' <summary>
    ''' About 30 logic ticks per second; the same tick also scrolls the background and asks for a
    ''' repaint.
    ''' </summary>
    Public Const CST_LOGIC_STEP_DURATION_MS As Integer = 33
    Public Const CST_SNOWFLAKES_SPEED_BASE_FACTOR As Integer = 5
    ''' <summary>
    ''' Collision radius of the cursor; the collision centre sits at MXPos + 4 + 12 and MYPos + 4 +
    ''' 12, which is also the centre of the guide circle drawn with diameter 24.
    ''' </summary>
    Public Const CST_CURSOR_SIZE As Integer = 12
    Public Const CST_CURSOR_RADIUS As Integer = 6
    Public Const CST_CURSOR_POS_OFFSET_X As Integer = 4
    Public Const CST_CURSOR_POS_OFFSET_Y As Integer = 4
    Public Const CST_MIN_ABSOLUTE_BACKGROUND_SCROLL_SPEED As Integer = 5
    Public Const CST_MAX_ABSOLUTE_BACKGROUND_SCROLL_SPEED As Integer = 100
    '    Variables
    Public Random As New MersenneTwister19937()
    Private WithEvents tmrLogic As New Timer
    Private FLAG_Running As Boolean = False
    Private FLAG_AlreadyMoving As Boolean = False
    ''' <summary>
    ''' Guide display mode cycled by Space: 0 draws nothing, 1 a filled circle, 2 three nested
    ''' outlines.
    ''' </summary>
    Private FLAG_DrawGuide As Integer = 0
    Private NumSnowflakes As Integer = CST_MIN_SNOWFLAKES
    Private Snowflakes() As cSnowflake
    ''' <summary>
    ''' Top-left of the 32 by 32 cursor image in client coordinates, updated only while the game
    ''' runs.
    ''' </summary>
    Private MXPos As Integer = 400
    Private MYPos As Integer = 600
    Private Score As ULong = 0
    Private HighScore As ULong = 0
    ''' <summary>
    ''' BackgroundOffset is the source x from which the background is drawn; it grows by
    ''' BackgroundSpeed each tick and resets to 0 once it passes the image width, so it stays within
    ''' 0 to Width.
    ''' </summary>
    Private BackgroundMusicStream, BackgroundOffset As Integer
    Private BackgroundSpeed As Integer = 15
    Private imgBackground As Image
    Private imgCursor As Image
    ''' <summary>
    ''' Set in Load to key out pure green exactly, since the low and high bounds are equal; used for
    ''' both the cursor and the background draws.
    ''' </summary>
    Private imgAttrib_Transparent As New Drawing.Imaging.ImageAttributes()
    '\\ 
    '/// Déclarations des fonctions/procédures propre au Formulaire -----------------------
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strNumSnowflakes As String, intNumSnowflakes As Integer
        ' Essai du chargement de l'image d'entête
        Try
            ' If either image fails to load, the form closes before FLAG_Running is set, so Paint
            ' and the tick, which both use the images, never do their work.
            imgCursor = Image.FromFile("Hand cursor (WC3-TFT) 32x32.bmp")
            imgAttrib_Transparent.SetColorKey( _
                System.Drawing.Color.FromArgb(0, 255, 0), _
                System.Drawing.Color.FromArgb(0, 255, 0) _
            )
        Catch ex As Exception
            MessageBox.Show( _
                "ERROR : ""Hand cursor (WC3-TFT) 32x32.bmp"" was not found.", _
                "", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error _
            )
            Me.Close()
            Exit Sub
        End Try
        ' Essai du chargement de l'image d'arrière-plan
        Try
            imgBackground = Image.FromFile("Background.0.bmp")
        Catch ex As Exception
            MessageBox.Show( _
                "ERROR : Background picture was ""Background.0.bmp"" was not found.", _
                "", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error _
            )
            Me.Close()
            Exit Sub
        End Try
        ' Demande du nombre de flocons
        strNumSnowflakes = NumSnowflakes.ToString()
        strNumSnowflakes = InputBox( _
            "Nombre de flocons maximum [min=25, max=250]", _
            "pSnowDodge", _
            strNumSnowflakes _
        )
        ' Traitement du input des flocons
        If strNumSnowflakes = "" Then
            ' InputBox returns an empty string when cancelled or left blank; End then stops the
            ' whole application, not just this form.
            Me.Close()
            End
        End If
        '    Essai du parsing
        Try
            ' Val reads the leading number and gives 0 for text, which the clamp below raises to
            ' 25; a value too large for Integer, such as 1e20, throws OverflowException on
            ' assignment and also falls back to 25.
            intNumSnowflakes = Val(strNumSnowflakes)
        Catch ex As Exception
            intNumSnowflakes = CST_MIN_SNOWFLAKES
        End Try
        '    Seuillage
        If intNumSnowflakes < CST_MIN_SNOWFLAKES Then
            intNumSnowflakes = CST_MIN_SNOWFLAKES
        End If
        If intNumSnowflakes > CST_MAX_SNOWFLAKES Then
            intNumSnowflakes = CST_MAX_SNOWFLAKES
        End If
        '    Et enfin, création des flocons
        NumSnowflakes = intNumSnowflakes
        ' The array size is fixed for the round; index 7 is the red x10 flake, which always exists
        ' because the minimum count is 25.
        ReDim Snowflakes(NumSnowflakes - 1)
        ' Seeds Rnd, from which every cSnowflake draws its size, height and speeds.
        Randomize(Now.Second())
        sbCreateSnowflakes()
        ' Démarrage du timer en attendant le début de la partie
        With tmrLogic
            ' The timer is enabled before FLAG_Running is set, so ticks fired while the start
            ' message box is open do nothing.
            .Interval = CST_LOGIC_STEP_DURATION_MS
            .Enabled = True
        End With
        MessageBox.Show("Cliquer OK pour démarrer le jeu", _
                    "pSnowDodger", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Information)
        ' The hand image stands in for the system pointer, which is shown again whenever a round
        ' ends.
        Cursor.Hide()
        Try
            Sound.Playback.cMusic.Create()
            ' Music is played directly through BASS once Create has initialised the device; any
            ' exception here is only shown, and the game starts without music.
            BackgroundMusicStream = Bass.BASS_StreamCreateFile(".\Resident Evil - Seizure of Power.mp3", 0, 0, BASSFlag.BASS_SAMPLE_LOOP)
            Bass.BASS_ChannelPlay(BackgroundMusicStream, False)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        FLAG_Running = True
        tmrLogic.Start()
    End Sub
    ''' <summary>
    ''' Zeroes every flake's fields; it assumes every slot holds a flake, as it does after
    ''' sbCreateSnowflakes.
    ''' </summary>
    Private Sub sbDestroySnowflakes()
        Dim intLoop As Integer
        For intLoop = 0 To Snowflakes.Length - 1
            Snowflakes(intLoop).Dispose()
        Next
    End Sub
    Private Sub sbCreateSnowflakes()
        Dim intLoop As Integer
        For intLoop = 0 To Snowflakes.Length - 1
            Snowflakes(intLoop) = fnCreateSnowflake()
            ' Placed just inside the right edge so the first fnMove bounds check (XPos > 800 -
            ' Size) does not reject it at once; for example, Size 9 gives XPos 790.
            Snowflakes(intLoop).XPos = 800 - Snowflakes(intLoop).Size - 1
        Next
    End Sub
    Private Function fnCreateSnowflake() As cSnowflake
        ' Size is 3 to 9 after rounding and YPos is 0 to 600; the X of 800 is always replaced by
        ' the caller.
        Return New cSnowflake( _
            CInt(Rnd() * 6 + 3), _
            800, _
            CInt(Rnd() * 600) _
        )
    End Function
    ''' <summary>
    ''' Per-tick game step: scroll the background, then for each flake move it, respawn it if out of
    ''' bounds, test for a collision and add its score; the title and high score are refreshed once
    ''' at the end.
    ''' </summary>
    Private Sub sbLogic(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLogic.Tick
        Dim intLoop As Integer, lngScore As ULong
        If FLAG_Running = True Then
            BackgroundOffset += BackgroundSpeed
            If BackgroundOffset > imgBackground.Width Then
                BackgroundOffset = 0
            End If
            For intLoop = 0 To Snowflakes.Length - 1
                ' Fonction de déplacement
                '  (1) Si le nouveau Snowflake ne correspond pas aux critéres de validité, on le remplace
                If Snowflakes(intLoop).fnMove() = False Then
                    ' The replacement keeps the slot index, so slot 7 stays the red flake.
                    Snowflakes(intLoop) = fnCreateSnowflake()
                    Snowflakes(intLoop).XPos = 800 - Snowflakes(intLoop).Size - 1
                End If
                ' Invalidate only marks the form for repainting, so calling it once per flake
                ' still leads to a single Paint after the tick returns.
                Invalidate(False)
                ' Passes the guide circle's centre; for example, MXPos 400 gives x 416.
                lngScore = Snowflakes(intLoop).fnCollide( _
                    MXPos + CST_CURSOR_POS_OFFSET_X + CST_CURSOR_SIZE, _
                    MYPos + CST_CURSOR_POS_OFFSET_Y + CST_CURSOR_SIZE _
                )
                ' A return of 1 always means a hit. The smallest flake has Radius 2, so a near miss
                ' needs at least 196 squared pixels and scores at least (196+1)/10, about 20.
                If lngScore = 1 Then
                    Cursor.Show()
                    ' The timer is stopped while the dialogs are open so no further ticks run;
                    ' every branch that continues the game restarts it.
                    tmrLogic.Stop()
                    Select Case MessageBox.Show( _
                        "TÉ MORT !" & vbCrLf & _
                        vbCrLf & _
                        "Recommencer = OUI" & vbCrLf & _
                        "Arrêter = NON" & vbCrLf & _
                        "Recommencer avec nouveau nombre de flocons = ANNULER", _
                        "", _
                        MessageBoxButtons.YesNoCancel, _
                        MessageBoxIcon.Exclamation _
                    )
                        '    Dans le cas d'une défaite :
                        Case Windows.Forms.DialogResult.Yes
                            '    On recommence avec la dernière valeur d'initialisation de flocons
                            sbDestroySnowflakes()
                            ' The new flakes keep the same count, so the rest of the outer loop
                            ' stays within the array.
                            sbCreateSnowflakes()
                            Invalidate(False)
                            Score = 0
                            MessageBox.Show("Cliquer OK pour démarrer le jeu" & vbCrLf & vbCrLf & _
                                    "Le flocon rouge vaut x10 de points", _
                                    "pSnowDodger", _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Information _
                            )
                            Cursor.Hide()
                            tmrLogic.Start()
                        Case Windows.Forms.DialogResult.No
                            Me.Close()
                            Exit Sub
                        Case Windows.Forms.DialogResult.Cancel
                            ' The form is hidden while asking for a new count; an empty answer
                            ' ends the application, as it does at startup.
                            Me.Hide()
                            sbDestroySnowflakes()
                            Dim strNumSnowflakes As String, intNumSnowflakes As Integer
                            strNumSnowflakes = NumSnowflakes.ToString()
                            strNumSnowflakes = InputBox( _
                                "Nombre de flocons maximum [min=25, max=250]", _
                                "pSnowDodge", _
                                strNumSnowflakes _
                            )
                            ' Traitement du input des flocons
                            If strNumSnowflakes = "" Then
                                Me.Close()
                                End
                            End If
                            '    Essai du parsing
                            Try
                                intNumSnowflakes = Val(strNumSnowflakes)
                            Catch ex As Exception
                                intNumSnowflakes = CST_MIN_SNOWFLAKES
                            End Try
                            '    Seuillage
                            If intNumSnowflakes < CST_MIN_SNOWFLAKES Then
                                intNumSnowflakes = CST_MIN_SNOWFLAKES
                            End If
                            If intNumSnowflakes > CST_MAX_SNOWFLAKES Then
                                intNumSnowflakes = CST_MAX_SNOWFLAKES
                            End If
                            '    Et enfin, création des flocons
                            NumSnowflakes = intNumSnowflakes
                            ' The array may now be shorter than when the outer For began, and that
                            ' loop's upper bound was fixed on entry, so the Exit Sub after the
                            ' timer restarts keeps it from indexing past the new end.
                            ReDim Snowflakes(NumSnowflakes - 1)
                            sbCreateSnowflakes()
                            Me.Show()
                            Invalidate(False)
                            Score = 0
                            MessageBox.Show("Cliquer OK pour démarrer le jeu" & vbCrLf & vbCrLf & _
                                    "Le flocon rouge vaut x10 de points", _
                                    "pSnowDodger", _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Information _
                            )
                            Cursor.Hide()
                            tmrLogic.Start()
                            Exit Sub
                        Case Windows.Forms.DialogResult.Abort
                        Case Windows.Forms.DialogResult.Retry
                        Case Windows.Forms.DialogResult.Ignore
                        Case Else
                    End Select
                Else
                    ' For example, a near miss worth 40 on flake 7 adds 400.
                    If intLoop = 7 Then  '\\ Lorsque le flocon est celui qui donne le x10 points
                        lngScore *= 10
                    End If
                    ' VB checks integer overflow by default, so adding past the ULong maximum
                    ' throws and the score restarts at 0.
                    Try
                        Score += lngScore
                    Catch ex As Exception
                        MessageBox.Show("Le pointage maximale a été atteint !!!", _
                                    "pSnowDodger", _
                                    MessageBoxButtons.OK _
                        )
                        Score = 0
                    End Try
                End If
            Next
            ' HighScore carries across rounds, while Score is reset on each restart.
            If Score > HighScore Then HighScore = Score
            Me.Text = "Souris: (" & MXPos.ToString() & "," & MYPos.ToString() & ")" & " <> Score maximal: (" & HighScore.ToString() & ")" & " <> Score: (" & Score.ToString() & ")"
            Invalidate(False)
        End If
    End Sub
    Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Reentrancy guard: a nested MouseMove that arrives during the update is ignored.
        If FLAG_AlreadyMoving = True Then Exit Sub
        FLAG_AlreadyMoving = True
        If FLAG_Running = True Then
            ' The pointer position becomes the cursor image's top-left corner, not its centre.
            MXPos = e.X()
            MYPos = e.Y()
        End If
        FLAG_AlreadyMoving = False
    End Sub
    ' Paint the board.
    Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim gr As Graphics = e.Graphics
        Dim intLoop As Integer
        If FLAG_Running = True Then
            gr.Clear(Color.Black)
            ' If more than 800 source pixels remain after the offset, one draw fills the board;
            ' otherwise a second copy from the image start is placed at x = Width - offset so it
            ' follows the end. For example, a 1000-wide image at offset 300 puts the second copy
            ' at x 700.
            If imgBackground.Width - BackgroundOffset > 800 Then
                gr.DrawImage(imgBackground, New Rectangle(0, 0, 800, 600), 0 + BackgroundOffset, 0, 800, 600, GraphicsUnit.Pixel, imgAttrib_Transparent)
            Else
                gr.DrawImage(imgBackground, New Rectangle(0, 0, 800, 600), 0 + BackgroundOffset, 0, 800, 600, GraphicsUnit.Pixel, imgAttrib_Transparent)
                gr.DrawImage(imgBackground, New Rectangle(imgBackground.Width - BackgroundOffset, 0, 800, 600), 0, 0, 800, 600, GraphicsUnit.Pixel, imgAttrib_Transparent)
            End If
            For intLoop = 0 To Snowflakes.Length - 1
                ' Flakes are drawn with XPos and YPos as the top-left of a circle whose diameter
                ' is Size, while collision uses XPos + Radius as the centre.
                If intLoop = 7 Then  '\\ Lorsque le flocon est celui qui donne le x10 points
                    gr.FillEllipse(Brushes.Red, _
                        Snowflakes(intLoop).XPos, _
                        Snowflakes(intLoop).YPos, _
                        Snowflakes(intLoop).Size, _
                        Snowflakes(intLoop).Size _
                    )
                Else
                    gr.FillEllipse(Brushes.LightGray, _
                            Snowflakes(intLoop).XPos, _
                            Snowflakes(intLoop).YPos, _
                            Snowflakes(intLoop).Size, _
                            Snowflakes(intLoop).Size _
                    )
                End If
            Next
            ' Draws the top-left 32 by 32 region of the cursor image with pure green keyed out.
            gr.DrawImage( _
                imgCursor, _
                New Rectangle( _
                    MXPos, _
                    MYPos, _
                    32, _
                    32 _
                ), _
                0, _
                0, _
                32, _
                32, _
                GraphicsUnit.Pixel, _
                imgAttrib_Transparent _
            )
            If FLAG_DrawGuide = 1 Then
                ' A diameter of 24 at offset 4 centres the guide on the collision point passed to
                ' fnCollide.
                gr.FillEllipse(Brushes.Blue, MXPos + CST_CURSOR_POS_OFFSET_X, MYPos + CST_CURSOR_POS_OFFSET_Y, CST_CURSOR_SIZE * 2, CST_CURSOR_SIZE * 2)
            End If
            If FLAG_DrawGuide = 2 Then
                gr.DrawEllipse(Pens.Blue, MXPos + CST_CURSOR_POS_OFFSET_X, MYPos + CST_CURSOR_POS_OFFSET_Y, CST_CURSOR_SIZE * 2, CST_CURSOR_SIZE * 2)
                ' Each inner outline is inset by one pixel, giving a ring three pixels thick.
                gr.DrawEllipse(Pens.Blue, MXPos + CST_CURSOR_POS_OFFSET_X + 1, MYPos + CST_CURSOR_POS_OFFSET_Y + 1, CST_CURSOR_SIZE * 2 - 2, CST_CURSOR_SIZE * 2 - 2)
                gr.DrawEllipse(Pens.Blue, MXPos + CST_CURSOR_POS_OFFSET_X + 2, MYPos + CST_CURSOR_POS_OFFSET_Y + 2, CST_CURSOR_SIZE * 2 - 4, CST_CURSOR_SIZE * 2 - 4)
            End If
        End If
    End Sub
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Escape
                Close()
            Case Windows.Forms.Keys.Space
                ' Cycles 0, 1, 2, then back to 0.
                FLAG_DrawGuide = (FLAG_DrawGuide + 1) Mod 3
        End Select
    End Sub
    Private Function fnDotProduct(ByVal V1 As PointF, ByVal V2 As PointF) As Single
        Return V1.X * V2.X + V1.Y * V2.Y
    End Function
    '\\
End Class

''' <summary>
''' A single flake: its position is the top-left corner, its speeds are pixels per tick, and Radius
''' is half of Size rounded to an Integer.
''' </summary>
Public Class cSnowflake
    '/// Constantes et variables ----------------------------------------------------------
    '    Constantes (voilà toute une nouvelle préoccupation en moins !)
    '    Variables
    Public Size, Radius As Integer
    Public XPos, YPos As Integer
    Public XSpd, YSpd As Integer
    '\\ 
    '/// Déclarations des fonctions/procédures propres à la Classe ------------------------
    Public Sub New(ByVal mSize As Integer, ByVal mXPos As Integer, ByVal mYPos As Integer)
        With Me
            .Size = mSize
            ' Assigning to Integer uses banker's rounding: Size 3 and 5 give Radius 2, while 7 and
            ' 9 give 4.
            .Radius = .Size / 2
            .XPos = mXPos
            .YPos = mYPos
            ' The parity of a random value from 1 to 101 picks down or up with near-equal odds.
            If CInt(Rnd() * 100 + 1) Mod 2 = 0 Then
                ' The vertical speed magnitude is 1 to 6 + Size; for example, Size 9 gives 1 to 15
                ' pixels per tick.
                .YSpd = CInt(Rnd() * (frmMain.CST_SNOWFLAKES_SPEED_BASE_FACTOR + .Size) + 1)
            Else
                .YSpd = -CInt(Rnd() * (frmMain.CST_SNOWFLAKES_SPEED_BASE_FACTOR + .Size) + 1)
            End If
            ' The horizontal speed is always negative, so every flake moves left by 1 to 11 +
            ' 2*Size pixels per tick; for example, Size 3 gives 1 to 17.
            .XSpd = -CInt(Rnd() * (frmMain.CST_SNOWFLAKES_SPEED_BASE_FACTOR + .Size) * 2 + 1)
        End With
    End Sub
    ''' <summary>
    ''' Moves one step, then reports False once the flake has passed the left limit (XPos &lt;
    ''' Size), the right limit or the bottom; there is no top limit, so a rising flake stays until
    ''' it crosses the left limit.
    ''' </summary>
    Public Function fnMove() As Boolean
        With Me
            .XPos += .XSpd
            .YPos += .YSpd
            If .XPos < 0 + .Size Or _
               .XPos > 800 - .Size Or _
               .YPos > 600 - .Size _
            Then
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Returns 1 when the flake's circle touches the cursor circle, a near-miss score when the
    ''' squared distance from the cursor point to the flake centre is under 2500 (50 pixels), and 0
    ''' otherwise.
    ''' </summary>
    Public Function fnCollide(ByVal MXPos As Integer, ByVal MYPos As Integer) As Integer
        ' (y - h)² + (x - k)² = r²
        Dim intDist As Integer = (Me.XPos + Me.Radius - MXPos) ^ 2 + (Me.YPos + Me.Radius - MYPos) ^ 2
        ' CST_CURSOR_SIZE is the guide circle's radius. Distance is measured from the flake's
        ' centre, so a hit is the two circles touching.
        Dim intMinDist As Integer = (Me.Radius + frmMain.CST_CURSOR_SIZE) ^ 2
        Dim lngScore As ULong = 0
        ' Example: a centre at x 104 with Radius 4 and the cursor point at x 120 on the same row
        ' gives 256, which is not below (4+12)^2 = 256, so the flake scores 257/10 rounded, which
        ' is 26.
        If intDist < intMinDist Then
            lngScore = 1
        ElseIf intDist < (50 ^ 2) Then
            ' Near-miss scores range from about 20 up to 250 at a squared distance of 2499.
            lngScore = (intDist + 1) / 10
        End If
        Return lngScore
    End Function
    ''' <summary>
    ''' Clears every field but releases nothing; the flake stays in the array until it is replaced.
    ''' </summary>
    Public Sub Dispose()
        With Me
            .XPos = 0
            .YPos = 0
            .XSpd = 0
            .YSpd = 0
            .Size = 0
            .Radius = 0
        End With
    End Sub
    '\\
End Class
