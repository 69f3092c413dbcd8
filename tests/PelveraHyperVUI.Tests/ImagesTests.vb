Imports System.Reflection
Imports System.Resources

''' <summary>
''' The images the UI's windows load by "/Images/..." (AddHost's refresh icon, the host trees' domain
''' and computer pictures, the loading animation, the settings list, LiveReport's task icon) are
''' WPF resources of the built program, where those pack URIs find them.
''' </summary>
Public Class ImagesTests

    <Fact>
    Public Sub EveryImageTheWindowsLoadIsInTheProgramsResources()
        Dim ui As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PelveraHyperVUI.exe"))
        Dim keys As New List(Of String)
        Using reader As New ResourceReader(ui.GetManifestResourceStream("PelveraHyperVUI.g.resources"))
            Dim entry As IDictionaryEnumerator = reader.GetEnumerator()
            While entry.MoveNext()
                keys.Add(CStr(entry.Key))
            End While
        End Using
        For Each image As String In {"refresh.ico", "nodomain.png", "domain.png", "computers.png", "hypervschedule.ico", "loadingcirclests16.gif", "database.png", "email.png", "userprofile.png"}
            Assert.Contains("images/" & image, keys)
        Next
    End Sub

End Class
