Namespace My

    ' The part of My.MyApplication that the designer keeps in Application.Designer.vb: the program
    ' starts on Form1.
    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.WindowsApplication1.Form1
        End Sub

    End Class

End Namespace
