' Shared theme choice and two fixed colours, with the light theme as default.
Imports System.Windows
Imports System.Windows.Media

Module theme
    Public ThisTheme As ApplicationTheme = ApplicationTheme.Light
    Public ListBackGround As Color = Color.FromArgb(255, 24, 225, 235)
    Public MainWindowBorderColor As Color = Color.FromArgb(255, 160, 160, 160)


End Module
