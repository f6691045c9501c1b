Imports System.ComponentModel

''' <summary>
''' A window derived from MyForm with Chinese and English resources: texts, a group box, combo box
''' items, tool strip items and a user control.
''' </summary>
Public Class LanguageForm
    Inherits MyForm
    Friend Label1 As New Label With {.Name = "Label1"}
    Friend GroupBox1 As New GroupBox With {.Name = "GroupBox1"}
    Friend Label2 As New Label With {.Name = "Label2"}
    Friend cbMode As New ComboBox With {.Name = "cbMode", .DropDownStyle = ComboBoxStyle.DropDownList}
    Friend ToolStrip1 As New ToolStrip With {.Name = "ToolStrip1"}
    Friend tsRun As New ToolStripButton With {.Name = "tsRun"}
    Friend tsStop As New ToolStripButton With {.Name = "tsStop"}
    Friend Panel1 As New LanguagePanel With {.Name = "Panel1"}

    Public Sub New()
        ' "$this" applies the form's own resources, such as its Text.
        Dim resources As New ComponentResourceManager(GetType(LanguageForm))
        resources.ApplyResources(Me, "$this")
        For Each c As Component In {Label1, GroupBox1, Label2, tsRun, tsStop}
            ' Component declares no Name, so the name of each control or tool strip item is read
            ' by reflection and used as its resource key.
            resources.ApplyResources(c, CType(c.GetType().GetProperty("Name").GetValue(c), String))
        Next
        ' "P1" has no resource, so the language tests expect it to stay unchanged in both
        ' languages.
        cbMode.Items.AddRange({resources.GetString("cbMode0"), resources.GetString("cbMode01"), resources.GetString("cbMode02"), "P1"})
        ToolStrip1.Items.AddRange({tsRun, tsStop})
        ' Label2 sits inside GroupBox1, so a language switch must reach nested controls too.
        ' Panel1 applies its own resources.
        GroupBox1.Controls.Add(Label2)
        Controls.AddRange({Label1, GroupBox1, cbMode, ToolStrip1, Panel1})
    End Sub
End Class
