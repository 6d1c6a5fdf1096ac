' Stand-in for the status bar control library Infragistics.Win.UltraWinStatusBar (not to be had): a
' plain control that holds its panels by key.
Imports System.Collections.ObjectModel

Namespace Infragistics.Win.UltraWinStatusBar

    Public Enum PanelStyle
        Text
        Progress
    End Enum

    ''' <summary>
    ''' This stub draws nothing, so its panels are never shown and a progress panel shows no bar.
    ''' The Infragistics control paints each panel. Here Text, Width, Style, Visible and the
    ''' progress value are only stored for code and tests to read.
    ''' </summary>
    Public Class UltraStatusBar
        Inherits Control

        Public ReadOnly Property Panels As New UltraStatusPanels
    End Class

    Public Class UltraStatusPanels
        Inherits KeyedCollection(Of String, UltraStatusPanel)

        Public Sub AddRange(ByVal panels As UltraStatusPanel())
            For Each panel As UltraStatusPanel In panels
                Add(panel)
            Next
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As UltraStatusPanel) As String
            Return item.Key
        End Function
    End Class

    Public Class UltraStatusPanel
        Public Property Key As String
        Public Property Width As Integer
        Public Property Style As PanelStyle
        Public Property Visible As Boolean = True
        Public Property Text As String
        Public ReadOnly Property ProgressBarInfo As New ProgressBarInfo
    End Class

    Public Class ProgressBarInfo
        Public Property Value As Integer
    End Class

End Namespace
