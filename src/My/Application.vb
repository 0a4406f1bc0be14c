Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' Makes frmMain the form that opens when the application starts.
        ''' </summary>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Grand_Theft_Auto_Backup.frmMain
        End Sub

    End Class

End Namespace
