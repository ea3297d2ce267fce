' Stand-in for the Outlook and Office object libraries (Microsoft.Office.Interop.Outlook and
' Microsoft.Office.Core), which no package registry serves here: a plain in-memory model of a compose
' window's command bars, with only the members that the program calls. Whoever makes an Inspector
' gives it its bars and their controls.
Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' A compose window.
    ''' </summary>
    Public Class Inspector
        Public ReadOnly Property CommandBars As Microsoft.Office.Core.CommandBars

        Public Sub New(ByVal commandBars As Microsoft.Office.Core.CommandBars)
            Me.CommandBars = commandBars
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Core

    Public Class CommandBars
        Private ReadOnly m_bars As New Dictionary(Of String, CommandBar)

        Public Sub New(ByVal ParamArray bars() As CommandBar)
            For Each bar In bars
                m_bars.Add(bar.Name, bar)
            Next
        End Sub

        ''' <summary>
        ''' Raises when the window has no bar of that name.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As CommandBar
            Get
                If Not m_bars.ContainsKey(name) Then Throw New ArgumentException("No command bar named " & name)
                Return m_bars(name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Name As String
        Public ReadOnly Property Controls As CommandBarControls

        Public Sub New(ByVal name As String, ByVal ParamArray controls() As CommandBarControl)
            Me.Name = name
            Me.Controls = New CommandBarControls(controls)
        End Sub

        ''' <summary>
        ''' Puts every control of the bar back to its default state.
        ''' </summary>
        Public Sub Reset()
            For index = 1 To Controls.Count
                Controls.Item(index).Reset()
            Next
        End Sub
    End Class

    Public Class CommandBarControls
        Private ReadOnly m_controls As CommandBarControl()

        Friend Sub New(ByVal controls() As CommandBarControl)
            m_controls = controls
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_controls.Length
            End Get
        End Property

        ''' <summary>
        ''' The index is 1-based.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As CommandBarControl
            Get
                Return m_controls(index - 1)
            End Get
        End Property
    End Class

    Public Class CommandBarControl
        Public ReadOnly Property Id As Integer
        Public Property Enabled As Boolean = True

        Public Sub New(ByVal id As Integer)
            Me.Id = id
        End Sub

        ''' <summary>
        ''' Puts the control back to its default state, enabled.
        ''' </summary>
        Public Sub Reset()
            Enabled = True
        End Sub
    End Class

End Namespace
