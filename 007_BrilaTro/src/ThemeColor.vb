''' <summary>
''' Styles any WinForms ButtonBase as flat in one of two fixed palettes: primary gives white text on
''' a filled background whose border matches the fill, darkening on hover and returning to the fill
''' when pressed, while secondary gives dark text on white with a one-pixel grey border and a light
''' tint on hover and press. Primary never sets BorderSize, so a button restyled from secondary
''' keeps a border of 1.
''' </summary>
Friend Module ThemeColor
    Public Sub SetPrimaryButtonColor(btn As System.Windows.Forms.ButtonBase)
        btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btn.ForeColor = System.Drawing.Color.White
        btn.BackColor = System.Drawing.Color.FromArgb(&HFF1E365E) ' #1E365E
        btn.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(&HFF1E365E)
        btn.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(&HFF152541) ' #152541 on hover
        btn.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(&HFF1E365E)
    End Sub
    Public Sub SetSecondaryButtonColor(btn As System.Windows.Forms.ButtonBase)
        btn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        btn.ForeColor = System.Drawing.Color.FromArgb(&HFF152541) ' #152541
        btn.BackColor = System.Drawing.Color.White
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(&HFF7A7A7A) ' #7A7A7A
        btn.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(&HFFDCEEF9) ' #DCEEF9
        btn.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(&HFFDCEEF9)
    End Sub
End Module
