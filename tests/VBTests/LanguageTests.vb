Imports System.IO
Imports Brimeto.BELLENO.Tools

Public Class LanguageTests
    <Fact>
    Public Sub TranslatesFromLocaleFileAndReturnsUnknownKeysUnchanged()
        ' The test writes its locale file into a Locale folder beside the assembly that defines
        ' Language.
        Dim dll As String = New Uri(GetType(Language).Assembly.CodeBase).LocalPath
        Dim folder As String = Path.Combine(Path.GetDirectoryName(dll), "Locale")
        Directory.CreateDirectory(folder)
        ' This writes one line, which maps the key "Zoom in" to its German text.
        File.WriteAllText(Path.Combine(folder, Path.GetFileName(dll) & ".de-DE"), "Zoom in|||Vergrößern" & vbLf)

        ' Deleting any fr-FR file means the French language has no file, so its lookup must return
        ' the key unchanged.
        File.Delete(Path.Combine(folder, Path.GetFileName(dll) & ".fr-FR"))
        Dim lang As New Language("de-DE")
        Assert.Equal("Vergrößern", lang("Zoom in"))
        Assert.Equal("No such key", lang("No such key"))
        Dim french As New Language("fr-FR")
        Assert.Equal("Zoom in", french("Zoom in"))
    End Sub
End Class
