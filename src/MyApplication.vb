Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' At startup the licence wizard form opens as the main form.
            Me.MainForm = My.Forms.DORLETOR_LicenseWizard
        End Sub
    End Class
End Namespace
