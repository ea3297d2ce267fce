' Stand-in for the C1.Win.C1Input control library, which no package registry serves here: only what
' the progress window's designer code uses. C1Button is a plain Windows Forms button that keeps the
' visual style it is given and draws as an ordinary button.
Namespace C1.Win.C1Input

    ''' <summary>
    ''' The look a button is given. The stand-in draws every style as a plain button.
    ''' </summary>
    Public Enum VisualStyle
        Custom
        System
        Office
    End Enum

    Public Class C1Button
        Inherits System.Windows.Forms.Button

        Public Property VisualStyleBaseStyle As VisualStyle
    End Class

End Namespace
