Imports System.Runtime.ExceptionServices

' Starts the program as a user does, through frmMain.Main, on an STA thread of its own in a
' temporary working folder, and runs a test's steps on the window's thread once it has loaded.
Module Driver
    Private failure As Exception

    ' Runs frmMain.Main in folder (a fresh one if none is given) and returns the folder. The
    ' window is closed after the steps, without saving, unless the steps ended the program.
    Function Run(steps As Action(Of frmMain), Optional folder As String = Nothing) As String
        If folder Is Nothing Then
            folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Directory.CreateDirectory(folder)
        End If
        Directory.SetCurrentDirectory(folder)
        failure = Nothing
        Dim thread As New Threading.Thread(
            Sub()
                Dim timer As New Timer() With {.Interval = 50}
                AddHandler timer.Tick,
                    Sub()
                        timer.Stop()
                        Dim f As frmMain = Application.OpenForms.OfType(Of frmMain)().Single()
                        Guard(Sub() steps(f))
                        If Not f.IsDisposed Then f.Close()
                    End Sub
                timer.Start()
                frmMain.Main()
            End Sub)
        thread.SetApartmentState(Threading.ApartmentState.STA)
        thread.Start()
        Assert.True(thread.Join(60000), "the program did not end")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
        Return folder
    End Function

    ' Answers the next dialog or message box that opens over frmMain: answer gets that form and
    ' closes it, by a button or by setting its DialogResult.
    Sub Answer(answer As Action(Of Form))
        Dim timer As New Timer() With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                Dim top As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                If TypeOf top Is frmMain Then Return
                timer.Stop()
                Guard(Sub() answer(top))
                If top.Visible AndAlso top.DialogResult = DialogResult.None Then top.DialogResult = DialogResult.Cancel
            End Sub
        timer.Start()
    End Sub

    Private Sub Guard(action As Action)
        Try
            action()
        Catch ex As Exception
            If failure Is Nothing Then failure = ex
        End Try
    End Sub

    ' Adds an entry through 追加 and the entry dialog, as a user types it.
    Sub AddEntry(f As frmMain, hour As String, minute As String, text As String)
        Answer(Sub(d)
                   Dim dlg As frmItem = d
                   dlg.txtHour.Text = hour
                   dlg.txtMin.Text = minute
                   dlg.txtItem.Text = text
                   dlg.btnOk.PerformClick()
               End Sub)
        f.btnAddItem.PerformClick()
    End Sub

    Function Entries(f As frmMain) As String()
        Return f.chkListSched.Items.Cast(Of String)().ToArray()
    End Function
End Module
