' Holds one shared colour palette and the helpers that style WinForms controls with it. Fonts are
' created with a fallback family. Inputs and buttons are styled by control type or a kind string.
' Rounded clipping regions are applied to buttons and panels and reapplied from a Resize handler.
' Card and header backgrounds are drawn through helpers meant to be called from Paint handlers.
' Card clipping and card painting share RoundedPath, and the default radii of PrepareCard and
' PrepareInset (16 and 13) match the radii DrawCard uses.
Imports System.Drawing.Drawing2D

Friend NotInheritable Class BackRigTheme
    Friend Shared ReadOnly Canvas As Color = Color.FromArgb(244, 247, 251)
    Friend Shared ReadOnly Surface As Color = Color.White
    Friend Shared ReadOnly SurfaceMuted As Color = Color.FromArgb(248, 250, 252)
    Friend Shared ReadOnly Border As Color = Color.FromArgb(220, 228, 239)
    Friend Shared ReadOnly BorderStrong As Color = Color.FromArgb(198, 210, 225)
    Friend Shared ReadOnly Ink As Color = Color.FromArgb(15, 23, 42)
    Friend Shared ReadOnly InkSoft As Color = Color.FromArgb(51, 65, 85)
    Friend Shared ReadOnly Muted As Color = Color.FromArgb(100, 116, 139)
    Friend Shared ReadOnly Navy As Color = Color.FromArgb(7, 17, 31)
    Friend Shared ReadOnly NavySoft As Color = Color.FromArgb(15, 36, 61)
    Friend Shared ReadOnly Blue As Color = Color.FromArgb(15, 111, 255)
    Friend Shared ReadOnly BlueHover As Color = Color.FromArgb(10, 88, 214)
    Friend Shared ReadOnly BluePressed As Color = Color.FromArgb(8, 70, 172)
    Friend Shared ReadOnly Cyan As Color = Color.FromArgb(34, 211, 238)
    Friend Shared ReadOnly Danger As Color = Color.FromArgb(220, 38, 38)
    Friend Shared ReadOnly DangerHover As Color = Color.FromArgb(185, 28, 28)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' If the Segoe UI Variable family is not installed (the constructor then substitutes a generic
    ''' font without throwing) or building it throws, the font falls back to plain Segoe UI with the
    ''' same size and style, so callers always get a Font.
    ''' </summary>
    Friend Shared Function Font(size As Single, Optional style As FontStyle = FontStyle.Regular, Optional display As Boolean = False) As Font
        Dim family = If(display, "Segoe UI Variable Display", "Segoe UI Variable Text")
        Try
            Dim created = New Font(family, size, style, GraphicsUnit.Point)
            If created.Name = family Then Return created
            created.Dispose()
        Catch
        End Try
        Return New Font("Segoe UI", size, style, GraphicsUnit.Point)
    End Function

    ''' <summary>
    ''' Sets a 10-point base font; child controls that don't set their own font inherit it.
    ''' </summary>
    Friend Shared Sub ApplyForm(form As Form)
        form.Font = Font(10.0F)
        form.BackColor = Canvas
    End Sub

    ''' <summary>
    ''' Null is ignored. Font, colours and a zero margin apply to every control. TextBox and
    ''' ComboBox then return after their own tweak, NumericUpDown gets a single border, and other
    ''' types get only the common styling.
    ''' </summary>
    Friend Shared Sub StyleInput(control As Control)
        If control Is Nothing Then Return
        control.Font = Font(10.0F)
        control.BackColor = Surface
        control.ForeColor = Ink
        control.Margin = New Padding(0)

        Dim textBox = TryCast(control, TextBox)
        If textBox IsNot Nothing Then
            textBox.BorderStyle = BorderStyle.FixedSingle
            Return
        End If

        Dim comboBox = TryCast(control, ComboBox)
        If comboBox IsNot Nothing Then
            comboBox.FlatStyle = FlatStyle.Flat
            ' With IntegralHeight off, the dropdown list's height isn't snapped to a whole number
            ' of items.
            comboBox.IntegralHeight = False
            Return
        End If

        Dim numeric = TryCast(control, NumericUpDown)
        If numeric IsNot Nothing Then
            numeric.BorderStyle = BorderStyle.FixedSingle
        End If
    End Sub

    ''' <summary>
    ''' The kind string is compared case-sensitively; anything other than "primary", "danger" or
    ''' "header", including Nothing, gets the neutral white style.
    ''' </summary>
    Friend Shared Sub StyleButton(button As Button, kind As String)
        If button Is Nothing Then Return
        button.FlatStyle = FlatStyle.Flat
        button.FlatAppearance.BorderSize = 1
        button.Cursor = Cursors.Hand
        button.Font = Font(9.75F, FontStyle.Bold)
        button.Padding = New Padding(13, 0, 13, 0)
        ' Height is raised to at least 40 pixels but never reduced.
        button.Height = Math.Max(button.Height, 40)
        button.UseVisualStyleBackColor = False

        Select Case kind
            Case "primary"
                button.BackColor = Blue
                button.ForeColor = Color.White
                button.FlatAppearance.BorderColor = Blue
                button.FlatAppearance.MouseOverBackColor = BlueHover
                button.FlatAppearance.MouseDownBackColor = BluePressed
            Case "danger"
                button.BackColor = Danger
                button.ForeColor = Color.White
                button.FlatAppearance.BorderColor = Danger
                button.FlatAppearance.MouseOverBackColor = DangerHover
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(153, 27, 27)
            Case "header"
                button.BackColor = Color.FromArgb(23, 52, 83)
                button.ForeColor = Color.White
                button.FlatAppearance.BorderColor = Color.FromArgb(51, 84, 119)
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(32, 71, 111)
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(18, 44, 73)
            Case Else
                button.BackColor = Surface
                button.ForeColor = InkSoft
                button.FlatAppearance.BorderColor = BorderStrong
                button.FlatAppearance.MouseOverBackColor = Color.FromArgb(239, 246, 255)
                button.FlatAppearance.MouseDownBackColor = Color.FromArgb(219, 234, 254)
        End Select
        ' The rounded region is applied now and reapplied on every resize, because a region is
        ' fixed in pixels and would clip wrongly after the button changes size.
        ApplyRoundedRegion(button, 10)
        AddHandler button.Resize, Sub(sender, e) ApplyRoundedRegion(DirectCast(sender, Control), 10)
    End Sub

    Friend Shared Sub PrepareCard(card As Panel, Optional radius As Integer = 16)
        If card Is Nothing Then Return
        card.BackColor = Surface
        ApplyRoundedRegion(card, radius)
        ' The lambda captures this call's radius, so later resizes keep the radius the card was
        ' prepared with.
        AddHandler card.Resize, Sub(sender, e) ApplyRoundedRegion(DirectCast(sender, Control), radius)
    End Sub

    Friend Shared Sub PrepareInset(card As Panel, Optional radius As Integer = 13)
        If card Is Nothing Then Return
        card.BackColor = SurfaceMuted
        ApplyRoundedRegion(card, radius)
        AddHandler card.Resize, Sub(sender, e) ApplyRoundedRegion(DirectCast(sender, Control), radius)
    End Sub

    ''' <summary>
    ''' Controls smaller than 2 pixels either way are skipped. The path is 1 pixel smaller than the
    ''' client area so the 1-pixel border's right and bottom edges stay visible; for a 200×100
    ''' control the rectangle is 0,0,199,99.
    ''' </summary>
    Friend Shared Sub DrawCard(control As Control, e As PaintEventArgs, Optional inset As Boolean = False)
        If control.ClientSize.Width < 2 OrElse control.ClientSize.Height < 2 Then Return
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim radius = If(inset, 13, 16)
        Using path = RoundedPath(New Rectangle(0, 0, control.ClientSize.Width - 1, control.ClientSize.Height - 1), radius)
            Using fill As New SolidBrush(If(inset, SurfaceMuted, Surface))
                e.Graphics.FillPath(fill, path)
            End Using
            Using border As New Pen(If(inset, Color.FromArgb(226, 233, 242), BackRigTheme.Border), 1.0F)
                e.Graphics.DrawPath(border, path)
            End Using
        End Using
    End Sub

    Friend Shared Sub DrawHeader(control As Control, e As PaintEventArgs)
        If control.ClientSize.Width < 2 OrElse control.ClientSize.Height < 2 Then Return
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The background runs horizontally from Navy at the left edge to NavySoft at the right.
        Using gradient As New LinearGradientBrush(control.ClientRectangle, Navy, NavySoft, LinearGradientMode.Horizontal)
            e.Graphics.FillRectangle(gradient, control.ClientRectangle)
        End Using

        ' The glow's diameter is the larger of 180 and three times the height, and the circle is
        ' centred on the top-right corner, so only its lower-left quarter shows. Example: height
        ' 64 gives 192, drawn at X = Width − 96, Y = −96.
        Dim glowSize = Math.Max(180, control.Height * 3)
        Dim glowRect = New Rectangle(control.Width - glowSize \ 2, -glowSize \ 2, glowSize, glowSize)
        Using glowPath As New GraphicsPath()
            glowPath.AddEllipse(glowRect)
            Using glow As New PathGradientBrush(glowPath)
                glow.CenterColor = Color.FromArgb(70, Cyan)
                ' The glow fades from cyan at alpha 70 in the centre to transparent at the rim.
                glow.SurroundColors = {Color.Transparent}
                e.Graphics.FillPath(glow, glowPath)
            End Using
        End Using

        Using accent As New SolidBrush(Color.FromArgb(210, Cyan))
            ' Draws a 3-pixel cyan strip along the bottom edge.
            e.Graphics.FillRectangle(accent, 0, control.Height - 3, control.Width, 3)
        End Using
    End Sub

    ''' <summary>
    ''' The full client size is used here, not size minus one, because the region clips the control.
    ''' The old region is disposed only after the new one is assigned, so the control is never left
    ''' holding a disposed region.
    ''' </summary>
    Friend Shared Sub ApplyRoundedRegion(control As Control, radius As Integer)
        If control Is Nothing OrElse control.ClientSize.Width < 2 OrElse control.ClientSize.Height < 2 Then Return
        Using path = RoundedPath(New Rectangle(0, 0, control.ClientSize.Width, control.ClientSize.Height), radius)
            Dim oldRegion = control.Region
            control.Region = New Region(path)
            If oldRegion IsNot Nothing Then oldRegion.Dispose()
        End Using
    End Sub

    ''' <summary>
    ''' Adds four quarter-circle arcs clockwise from the top-left corner, and CloseFigure joins them
    ''' with straight edges. The diameter is twice the radius, at least 2. Example: rect 0,0,100,40
    ''' with radius 10 gives diameter 20 and arcs at (0,0), (80,0), (80,20) and (0,20). The caller
    ''' owns and disposes the returned path.
    ''' </summary>
    Private Shared Function RoundedPath(rect As Rectangle, radius As Integer) As GraphicsPath
        Dim path As New GraphicsPath()
        Dim diameter = Math.Max(2, radius * 2)
        Dim arc = New Rectangle(rect.X, rect.Y, diameter, diameter)
        path.AddArc(arc, 180.0F, 90.0F)
        arc.X = rect.Right - diameter
        path.AddArc(arc, 270.0F, 90.0F)
        arc.Y = rect.Bottom - diameter
        path.AddArc(arc, 0.0F, 90.0F)
        arc.X = rect.Left
        path.AddArc(arc, 90.0F, 90.0F)
        path.CloseFigure()
        Return path
    End Function
End Class
