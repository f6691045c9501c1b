''' <summary>
''' Runs LanguageForm on an STA thread of its own, as WinForms needs, and rethrows any failure on
''' the test thread after Join. MyForm.SetLanguage is checked switching to 英文 and back to 中文. The
''' form, label, group box, nested label, tool strip text and tooltip, and the user control's title
''' all change, the combo keeps "P1", and selected index 2 survives the item refill.
''' </summary>
Public Class MyFormTests
    <Fact>
    Public Sub SetLanguageSwitchesTextsItemsAndKeepsTheSelection()
        Dim failure As Exception = Nothing
        Dim ui As New Threading.Thread(
            Sub()
                Try
                    Using f As New LanguageForm
                        f.cbMode.SelectedIndex = 2
                        Assert.True(MyForm.SetLanguage(Language.LanguageEnum.英文, f))
                        Assert.Equal({"Language form", "Mode", "Parameters", "Speed", "Run", "Stop", "Title"},
                                     {f.Text, f.Label1.Text, f.GroupBox1.Text, f.Label2.Text, f.tsRun.Text, f.tsStop.ToolTipText, f.Panel1.lblTitle.Text})
                        Assert.Equal({"Manual", "Auto", "Step", "P1"}, f.cbMode.Items.Cast(Of String))
                        Assert.Equal(2, f.cbMode.SelectedIndex)
                        Assert.True(MyForm.SetLanguage(Language.LanguageEnum.中文, f))
                        Assert.Equal({"语言窗口", "模式", "速度", "运行", "标题"},
                                     {f.Text, f.Label1.Text, f.Label2.Text, f.tsRun.Text, f.Panel1.lblTitle.Text})
                        Assert.Equal({"手动", "自动", "单步", "P1"}, f.cbMode.Items.Cast(Of String))
                        Assert.Equal(2, f.cbMode.SelectedIndex)
                    End Using
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub)
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw failure
    End Sub
End Class
