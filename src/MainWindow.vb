''' <summary>
''' The program's window. It loads the language file and the skin, shows the skin and binds its
''' controls through Skin.
''' </summary>
Public Class MainWindow
    Inherits Window

    <STAThread>
    Shared Sub Main()
        Dim app As New Application()
        app.Run(New MainWindow())
    End Sub

    ''' <summary>
    ''' Returns the path of file in folder under the program's own directory. An empty folder means
    ''' that directory itself.
    ''' </summary>
    Public Shared Function GetAppPathSpecial(folder As String, file As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder, file)
    End Function

    Sub New()
        ' The language comes first, because captions are translated while the controls are bound.
        loadLanguageXml(GetAppPathSpecial("lang", "german.xml"))
        Using stream As IO.Stream = IO.File.OpenRead(GetAppPathSpecial("skin", "Default.xaml"))
            CurrentSkin = Markup.XamlReader.Load(stream)
        End Using
        Content = CurrentSkin
        SetControlVariables()
    End Sub
End Class
