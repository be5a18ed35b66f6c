''' <summary>
''' The navy and gold house style shared by the interface. frmMain sets its own colours, fonts
''' and padding after each Style call, so these give only the common look.
''' </summary>
Public Module LANMEVANHouseStyle

    Public ReadOnly Navy As Color = Color.FromArgb(0, 32, 80)
    Public ReadOnly PanelBlue As Color = Color.FromArgb(20, 60, 120)
    Public ReadOnly Gold As Color = Color.FromArgb(255, 196, 37)
    Public ReadOnly BorderGray As Color = Color.FromArgb(140, 150, 165)
    Public ReadOnly DisabledBlueGray As Color = Color.FromArgb(70, 85, 110)
    Public ReadOnly StatusGreen As Color = Color.FromArgb(120, 230, 120)

    ' The header title uses the same family.
    Private Const FontFamilyName As String = "Segoe UI"

    Public Function CreateLabelFont(size As Single) As Font
        Return New Font(FontFamilyName, size, FontStyle.Bold)
    End Function

    Public Function CreateSectionFont(size As Single) As Font
        Return New Font(FontFamilyName, size, FontStyle.Bold)
    End Function

    Public Function CreateButtonFont(size As Single) As Font
        Return New Font(FontFamilyName, size, FontStyle.Bold)
    End Function

    Public Function CreateNormalFont(size As Single) As Font
        Return New Font(FontFamilyName, size, FontStyle.Regular)
    End Function

    Public Sub StyleGroupBox(targetGroupBox As GroupBox)

        With targetGroupBox
            .FlatStyle = FlatStyle.Flat
            .ForeColor = Gold
            .BackColor = Navy
        End With

    End Sub

    Public Sub StyleButton(targetButton As Button)

        ' Flat, so that the caller's FlatAppearance.BorderColor is drawn.
        With targetButton
            .FlatStyle = FlatStyle.Flat
            .FlatAppearance.BorderSize = 1
            .UseVisualStyleBackColor = False
            .BackColor = PanelBlue
            .ForeColor = Color.White
            .Cursor = Cursors.Hand
        End With

    End Sub

    Public Sub StyleLogBox(targetLogBox As RichTextBox, size As Single)

        With targetLogBox
            .Font = New Font("Consolas", size, FontStyle.Regular)
            .BackColor = Color.Black
            .ForeColor = Color.White
            .BorderStyle = BorderStyle.None
        End With

    End Sub

End Module
