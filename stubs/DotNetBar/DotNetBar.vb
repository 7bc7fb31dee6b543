' A stand-in for the commercial DotNetBar control library, which no package registry serves:
' only the controls, members and values that RegistryCleaner.Designer.vb uses.

Public Enum eButtonColor
    OrangeWithBackground
End Enum

Public Enum eDotNetBarStyle
    StyleManagerControlled
End Enum

Public Class SuperTabControlPanel
    Inherits Panel
End Class

''' <summary>
''' A button that paints its own label, as the library's button draws itself: under Mono a plain
''' Button 21 pixels high shows no label at all. ColorTable, ImageTextSpacing and Style are kept.
''' </summary>
Public Class ButtonX
    Inherits Button

    Public Property ColorTable As eButtonColor
    Public Property ImageTextSpacing As Integer
    Public Property Style As eDotNetBarStyle

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ButtonRenderer.DrawButton(e.Graphics, ClientRectangle, If(Enabled, PushButtonState.Normal, PushButtonState.Disabled))
        TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, SystemColors.GrayText),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
End Class
