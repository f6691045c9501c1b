Imports System.ComponentModel

''' <summary>
''' A user control with resources of its own, keyed by its instance name's children.
''' </summary>
Public Class LanguagePanel
    Inherits UserControl
    Friend lblTitle As New Label With {.Name = "lblTitle"}

    Public Sub New()
        Dim resources As New ComponentResourceManager(GetType(LanguagePanel))
        resources.ApplyResources(lblTitle, "lblTitle")
        Controls.Add(lblTitle)
    End Sub
End Class
