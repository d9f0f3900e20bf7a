''' <summary>
''' Tests application startup and shutdown by running it in-process and closing the first open form
''' from an Idle handler, so no user input is needed. The settings test depends on its step order:
''' the first run saves on exit, and then turning off SaveMySettingsOnExit must leave the count
''' unchanged.
''' </summary>
Public Class AppTests

    ' Runs My.Application as its Sub Main does, closing the main window once it is idle.
    Private Shared Function RunAndClose() As Form
        Dim main As Form = Nothing
        Dim close As EventHandler = Sub()
                                        ' The form is captured so the caller can inspect it after
                                        ' Run returns.
                                        main = Application.OpenForms(0)
                                        main.Close()
                                    End Sub
        AddHandler Application.Idle, close
        Try
            My.MyProject.Application.Run(New String() {})
        Finally
            ' Removing the handler even when Run throws keeps it from closing forms in later
            ' tests.
            RemoveHandler Application.Idle, close
        End Try
        Return main
    End Function

    <Fact>
    Public Sub StartOpensMainWindowAndClosingItEndsRun()
        ' Run returning at all shows that closing the form ended the message loop.
        Assert.True(RunAndClose().IsDisposed)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedOnceOnExitOnlyWhenSaveMySettingsOnExit()
        Dim saves = 0
        AddHandler My.Settings.SettingsSaving, Sub() saves += 1
        Dim again = My.Settings
        RunAndClose()
        Assert.Equal(1, saves)
        My.MyProject.Application.SaveMySettingsOnExit = False
        RunAndClose()
        ' Still 1 means the second run did not save.
        Assert.Equal(1, saves)
    End Sub
End Class
