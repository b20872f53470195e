' Declares option enumerations: gradient directions, alignment and reordering choices, wizard page
' styles, resize grip positions, button styles and the TipDugmeta key kinds.
Imports System.Windows.Forms

Public Enum LinearGradientMode
    Horizontal = CInt(System.Drawing.Drawing2D.LinearGradientMode.Horizontal)
    Vertical = CInt(System.Drawing.Drawing2D.LinearGradientMode.Vertical)
    ForwardDiagonal = CInt(System.Drawing.Drawing2D.LinearGradientMode.ForwardDiagonal)
    BackwardDiagonal = CInt(System.Drawing.Drawing2D.LinearGradientMode.BackwardDiagonal)
    ''' <summary>
    ''' None takes 4, which lies past the four values mirrored from the drawing enum, so casting it
    ''' back yields no defined member there.
    ''' </summary>
    None = 4
End Enum

Public Enum HowAlign
    Center = 1
    LeftOrTop = 2
End Enum

Public Enum HowReorder
    Horizontal = 1
    Vertical = 2
End Enum

Public Enum WizardPageStyle
    Standard
    Welcome
    Finish
    Custom
End Enum

Public Enum SizeBar
    UpLeft
    UpMiddle
    UpRight
    RightMiddle
    DownRight
    DownMiddle
    DownLeft
    LeftMiddle
    None
End Enum

Public Enum ButtonStyle
    Standard
    DropDown
    Toggle
    Separator
End Enum

Public Enum TipDugmeta
    NISTA = 0
    CAPSLOCK = 1
    NUMLOCK = 2
    INSERT = 3
End Enum
