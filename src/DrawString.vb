' Describes one on-screen text label and draws it with the game's native text functions. Positions
' are stored in pixels and turned into fractions of the current resolution at draw time, so
' AtScreenPercent and DrawText pass through the two shared conversion helpers in opposite
' directions. A caller fills the public fields, optionally through AtScreenPercent, then calls
' DrawText on each frame the label should show. Clear resets the fields so the object can be
' reused.
Imports System.Drawing
Imports GTA
Imports GTA.Native

Public Class DrawString
    Public Text As String
    Public Font As Integer
    Public ForeColor As Color
    Public SetEdge As Boolean
    Public Background As Boolean
    Public WrapText As Boolean
    Public PositionX As Integer
    Public PositionY As Integer
    Public BackColor As Color
    Public EdgeColor As Color
    Public CentreText As Boolean
    Public TextWrapWidth As Single
    Public TextWrapHeight As Single
    Public TextScaleWidth As Single
    Public TextScaleHeight As Single
    Public Shadow As HintShadowType
    Public Rectangle As RectangleF
    Public Duration As Integer
    Public LineCount As Integer

    Enum HintShadowType
        None = -1
        Down = 0
        Up = 1
        Left = 2
        Right = 3
    End Enum

    ''' <summary>
    ''' Despite the name, X and Y are fractions of the screen. The divide and multiply by 100 cancel
    ''' out, giving X times the width, so on a 1280-wide screen X = 0.5 gives 640 pixels. CInt
    ''' rounds the result to whole pixels.
    ''' </summary>
    Public Shared Function ScreenPercentToScreen(ByVal X As Single, ByVal Y As Single) As Size
        Dim onex As Single = Game.Resolution.Width / 100
        Dim oney As Single = Game.Resolution.Height / 100
        Return New Size With {.Width = CInt(X * onex * 100), .Height = CInt(Y * oney * 100)}
    End Function
    ''' <summary>
    ''' This is the inverse of ScreenPercentToScreen: it returns the pixel position divided by the
    ''' resolution, so 640 on a 1280-wide screen gives 0.5.
    ''' </summary>
    Public Shared Function ScreenPositionToScreenPercent(ByVal X As Integer, ByVal Y As Integer) As Vector2
        Dim onex As Single = Game.Resolution.Width / 100
        Dim oney As Single = Game.Resolution.Height / 100
        Return New Vector2 With {.X = X / onex / 100, .Y = Y / oney / 100}
    End Function

    ''' <summary>
    ''' A white label at a position given in screen fractions, as the scripts' HUD settings give it.
    ''' </summary>
    Public Shared Function AtScreenPercent(ByVal Position As Vector2, ByVal Font As Integer, ByVal Scale As Vector2) As DrawString
        Dim at As Size = ScreenPercentToScreen(Position.X, Position.Y)
        Return New DrawString With {.PositionX = at.Width, .PositionY = at.Height, .Font = Font, .ForeColor = Color.White,
                                    .TextScaleWidth = Scale.X, .TextScaleHeight = Scale.Y}
    End Function

    ''' <summary>
    ''' Fields go back to their defaults. Shadow becomes 0, which is Down rather than None, so a
    ''' cleared label still draws with a shadow. EdgeColor is left unchanged.
    ''' </summary>
    Public Sub Clear()
        Me.Rectangle = New RectangleF
        Me.BackColor = New Color
        Me.Duration = Nothing
        Me.Text = Nothing
        Me.ForeColor = New Color
        Me.Font = Nothing
        Me.CentreText = Nothing
        Me.TextWrapHeight = Nothing
        Me.TextWrapWidth = Nothing
        Me.TextScaleHeight = Nothing
        Me.TextScaleWidth = Nothing
        Me.Shadow = Nothing
        Me.PositionX = Nothing
        Me.PositionY = Nothing
        Me.Background = Nothing
        Me.WrapText = Nothing
        Me.SetEdge = Nothing
        Me.LineCount = Nothing
    End Sub
    Public Sub DrawText()
        Dim width As Single
        Dim lines As Integer
        ' The SET_TEXT_ calls below style the next text draw, so they must run before the width is
        ' measured and the text is displayed.
        Dim textlocation As Vector2 = DrawString.ScreenPositionToScreenPercent(Me.PositionX, Me.PositionY)
        Native.Function.Call("SET_TEXT_FONT", {Me.Font})
        Native.Function.Call("SET_TEXT_CENTRE", {Me.CentreText})
        ' Every value other than None gets the same shadow, so the direction is not used.
        If Me.Shadow = HintShadowType.None Then
            Native.Function.Call("SET_TEXT_DROPSHADOW", {0, 0, 0, 0, 255})
        Else
            Native.Function.Call("SET_TEXT_DROPSHADOW", {1, 1, 1, 1, 50})
        End If
        Native.Function.Call("SET_TEXT_SCALE", {Me.TextScaleWidth, Me.TextScaleHeight})
        If Me.WrapText Then
            Native.Function.Call("SET_TEXT_WRAP", {Me.TextWrapWidth, Me.TextWrapHeight})
        End If
        Native.Function.Call("SET_TEXT_COLOUR", {Me.ForeColor.R, Me.ForeColor.G, Me.ForeColor.B, Me.ForeColor.A, 100})
        Native.Function.Call("SET_TEXT_JUSTIFY", {2})
        If Me.SetEdge Then
            Native.Function.Call("SET_TEXT_EDGE", {1, Me.EdgeColor.R, Me.EdgeColor.G, Me.EdgeColor.B, Me.EdgeColor.A})
        Else
            Native.Function.Call("SET_TEXT_EDGE", {0, 0, 0, 0, Me.EdgeColor.A})
        End If
        ' The width is a screen fraction measured with the style set above. It centres the text
        ' horizontally and sizes the automatic background.
        width = Native.Function.Call(Of Single)("GET_STRING_WIDTH_WITH_STRING", {"STRING", Me.Text})
        If Me.Background Then
            ' The line count is the number of tilde-separated pieces plus one, so "a~n~b" gives 4.
            ' It pushes the background's centre down below the text position.
            lines = Me.Text.Split(New String() {"~"}, StringSplitOptions.None).Count + 1
            ' A positive Rectangle size is read in thousandths of the screen, so a width of 200
            ' becomes 0.2.
            If Me.Rectangle.Width > 0 Then
                Native.Function.Call("DRAW_RECT", {textlocation.X, textlocation.Y + (((Me.TextScaleHeight) / 75) * lines), Me.Rectangle.Width / 1000, Me.Rectangle.Height / 1000, Me.BackColor.R, Me.BackColor.G, Me.BackColor.B, Me.BackColor.A})
            Else
                ' Otherwise the box is sized from the text: a width of 0.2 becomes 0.2 + 0.02 +
                ' 0.05 = 0.27, and its height grows with LineCount.
                Native.Function.Call("DRAW_RECT", {textlocation.X, textlocation.Y + (((Me.TextScaleHeight) / 100) * lines), width + (width / 100 * 10) + 0.05, ((Me.TextScaleHeight / 10) * Me.LineCount), Me.BackColor.R, Me.BackColor.G, Me.BackColor.B, Me.BackColor.A})
            End If
        End If
        ' The text is drawn after the rectangle so it sits on top. Shifting it left by half its
        ' width centres it on PositionX.
        Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", {textlocation.X - width / 2, textlocation.Y, "STRING", Me.Text})
    End Sub
End Class
