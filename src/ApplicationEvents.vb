Namespace My
    Partial Friend Class MyApplication

        ''' <summary>
        ''' Appends the time and the error's message to Log-Erro.txt beside the program.
        ''' </summary>
        Public Sub Grava_Log_Erro(ByVal ex As Exception)
            Dim file As New IO.StreamWriter(System.Windows.Forms.Application.StartupPath + "\Log-Erro.txt", True)
            file.WriteLine(Now + "    " + ex.Message)
            file.Close()
        End Sub

    End Class
End Namespace
