Imports System.Windows

''' <summary>
''' The program's messages and Yes/No confirmations: modal over the owner, returning the button
''' that the user chose.
''' </summary>
Public Module GlassMessageDialog
    Public Function Show(owner As Window, message As String, caption As String,
                         buttons As MessageBoxButton, icon As MessageBoxImage) As MessageBoxResult
        Return MessageBox.Show(owner, message, caption, buttons, icon)
    End Function
End Module
