' Switches the running thread's culture, then re-applies localized resources to a form or user
' control and down through its child controls, grid columns, tool strip items and combo box items.
' SetLanguage sets the culture and builds a ComponentResourceManager from the form's type. It
' hands that manager to SetLanguageControl, which walks the control tree; a nested user control
' restarts the walk with a manager for its own type. Tool strips go through SetLanguageToolStrip,
' which recurses into drop-down items. Failures are swallowed: the public functions return False,
' and the walk skips the failing child.
Imports System.ComponentModel

Public Class MyForm
    ''' <summary>
    ''' The color update runs before InitializeComponent, so it happens before the designer-created
    ''' controls exist.
    ''' </summary>
    Public Sub New()
        MyBase.New
        
        'This call is required by the designer.
        ColorGlobalVariable.UpdateColor()
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
    
    ''' <summary>
    ''' Any value other than 英文 falls back to zh-cn. Both the UI culture (resource lookup) and the
    ''' formatting culture are set, and they stay changed even if a later step throws and False is
    ''' returned.
    ''' </summary>
    Public Shared Function SetLanguage(ByVal Language As LanguageEnum, ByVal frm As Form) As Boolean
        Try
            Select Case Language
                Case LanguageEnum.英文
                    Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                    Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("en-us")
                Case Else
                    Threading.Thread.CurrentThread.CurrentUICulture = System.Globalization.CultureInfo.GetCultureInfo("zh-cn")
                    Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.GetCultureInfo("zh-cn")
            End Select
            ' The manager is keyed by frm's concrete type, so it reads that form's own resources;
            ' "$this" holds the form's own properties.
            Dim ComponentResourceManager As New System.ComponentModel.ComponentResourceManager(frm.GetType)
            ComponentResourceManager.ApplyResources(frm, "$this")
            SetLanguageControl(frm, ComponentResourceManager)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does not touch the thread culture; it uses whatever culture is current. Nested user controls
    ''' come here so they read their own type's resources rather than the parent's.
    ''' </summary>
    Public Shared Function SetLanguage(ByVal UserControl As UserControl) As Boolean
        Try
            Dim ComponentResourceManager As New System.ComponentModel.ComponentResourceManager(UserControl.GetType)
            ' The user control's own properties are stored under "$this" in its resources.
            ComponentResourceManager.ApplyResources(UserControl, "$this")
            SetLanguageControl(UserControl, ComponentResourceManager)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Each direct child sits in its own Try, so an exception on one child skips only that child
    ''' and its subtree.
    ''' </summary>
    Private Shared Sub SetLanguageControl(ByVal e As Control, ByVal ComponentResourceManager As System.ComponentModel.ComponentResourceManager)
        For Each el As Control In e.Controls
            Try
                ' User controls are tested first, so their children use their own resource
                ' manager; the Boolean result is ignored.
                If TypeOf el Is UserControl Then
                    SetLanguage(CType(el, UserControl))
                ElseIf el.HasChildren Then

                    ' Of the containers, only TabPage, GroupBox and DataGridView get their own
                    ' resources applied; others, such as a Panel, are only recursed into.
                    Select Case True

                        Case TypeOf el Is TabPage
                            ComponentResourceManager.ApplyResources(el, el.Name)

                        Case TypeOf el Is GroupBox
                            ComponentResourceManager.ApplyResources(el, el.Name)
                        
                        Case TypeOf el Is DataGridView
                            Dim dgvd As DataGridView = CType(el, DataGridView)
                            Dim ei As Integer = 0
                            ' Resources are applied per column by column name; with zero columns
                            ' the loop body never runs.
                            Do While dgvd.ColumnCount - 1 >= ei
                                ComponentResourceManager.ApplyResources(dgvd.Columns(ei), dgvd.Columns(ei).Name)
                                ei = ei + 1
                            Loop

                    End Select
                    ' Every container is recursed into after its own resources, if any, are
                    ' applied.
                    SetLanguageControl(el, ComponentResourceManager)
                Else
                    Select Case True
                        Case TypeOf el Is ToolStrip
                            SetLanguageToolStrip(CType(el, ToolStrip), ComponentResourceManager)
                        Case TypeOf el Is ComboBox
                            Dim cb As ComboBox = CType(el, ComboBox)
                            Dim iMax As Integer = cb.Items.Count
                            Dim iSel As Integer = cb.SelectedIndex
                            If iMax > 0 Then
                                ' Items are rebuilt only when the first item has a translation.
                                ' The item count stays as it was, and an item whose later key is
                                ' missing keeps its text.
                                If Not IsNothing(ComponentResourceManager.GetString(cb.Name & "0")) Then
                                    ' For a combo named cb1 with three items, the keys read are
                                    ' cb10, cb101 and cb102. The snapshot keeps the old texts as
                                    ' fallbacks, because Clear discards them.
                                    Dim Old = cb.Items.Cast(Of Object).ToArray()
                                    cb.Items.Clear()
                                    Dim ms As String
                                    For itemIndex As Integer = 0 To iMax - 1
                                        If itemIndex = 0 Then
                                            ms = ComponentResourceManager.GetString(cb.Name & "0")
                                        Else
                                            ms = ComponentResourceManager.GetString(cb.Name & "0" & itemIndex)
                                        End If
                                        cb.Items.Add(If(ms, Old(itemIndex)))
                                    Next
                                    ' Restores the previous index; -1 leaves nothing selected.
                                    cb.SelectedIndex = iSel
                                End If
                            End If
                        Case Else
                            ComponentResourceManager.ApplyResources(el, el.Name)
                    End Select
                End If
            Catch ex As Exception

            End Try

        Next
    End Sub

    Private Shared Sub SetLanguageToolStrip(ByVal e As ToolStrip, ByVal ComponentResourceManager As System.ComponentModel.ComponentResourceManager)
        If e.Items.Count > 0 Then
            For Each el As ToolStripItem In e.Items
                SetLanguageToolStripItem(el, ComponentResourceManager)
                ' The tooltip is overwritten with the freshly translated text, replacing any
                ' tooltip from resources.
                el.ToolTipText = el.Text
            Next
        End If
    End Sub
    Private Shared Sub SetLanguageToolStripItem(ByVal e As ToolStripItem, ByVal ComponentResourceManager As System.ComponentModel.ComponentResourceManager)
        ComponentResourceManager.ApplyResources(e, e.Name)
        ' Menu items and drop-down buttons recurse depth-first into their nested items.
        If e.GetType.IsSubclassOf(GetType(ToolStripDropDownItem)) Then
            Dim el As ToolStripDropDownItem = CType(e, ToolStripDropDownItem)
            If el.DropDownItems.Count > 0 Then
                For Each eel As ToolStripItem In el.DropDownItems
                    SetLanguageToolStripItem(eel, ComponentResourceManager)
                Next
            End If
        End If
    End Sub
End Class
