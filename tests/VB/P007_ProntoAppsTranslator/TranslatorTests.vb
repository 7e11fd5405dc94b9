' Checks the translator web service client against a Python script run as a local server on port
' 10300. TranslatorServer is an xUnit class fixture: it starts the script once for the whole test
' class, waits for its first output line, and kills it when the class is done. Each test builds a
' fresh client pointed at that server.
Imports System.Web.Services.Protocols
Imports ProntoAppsTranslator
Imports ProntoAppsTranslator.ProntoServices

''' <summary>Runs the translation service stand-in (stubs/servers/translator) on 127.0.0.1:10300.</summary>
Public Class TranslatorServer
    Implements IDisposable

    Private ReadOnly Proc As Process

    Public Sub New()
        Dim script As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "stubs", "servers", "translator", "translator.py")
        ' The script path is quoted so a space in the build directory stays within one argument;
        ' the port follows it.
        Dim info As New ProcessStartInfo("python3", """" & IO.Path.GetFullPath(script) & """ 10300")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Proc = Process.Start(info)
        ' Blocks until the script writes its first line, so no test runs before that point.
        Proc.StandardOutput.ReadLine()
    End Sub

    Public Function Client() As Translator
        Dim t As New Translator
        t.Url = "http://127.0.0.1:10300/ProntoServices/Translator"
        Return t
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.Kill()
        ' Dispose returns only once the process has ended.
        Proc.WaitForExit()
    End Sub

End Class

Public Class TranslatorTests
    Implements IClassFixture(Of TranslatorServer)

    Private ReadOnly Server As TranslatorServer

    Public Sub New(ByVal server As TranslatorServer)
        Me.Server = server
    End Sub

    <Fact>
    Public Sub ListsProvidersWithTheirLanguagesByName()
        Dim providers As New List(Of TranslationProvider)
        ' Each provider from the wire is wrapped in TranslationProvider, which supplies the
        ' display name and the named languages checked below.
        For Each p As provider In Server.Client().GetProviders()
            providers.Add(New TranslationProvider(p))
        Next
        Assert.Equal("Word list", providers(0).ToString())
        Dim names As List(Of String) = providers(0).Languages.ConvertAll(Function(l) l.ToString())
        Assert.Contains("German", names)
        Assert.Contains("Chinese (Simplified)", names)
    End Sub

    <Fact>
    Public Sub TranslatesFromEnglishToGerman()
        Assert.Equal("Hallo welt", Server.Client().TranslateFromTo("TEST01", "Hello world", "en", "de"))
    End Sub

    <Fact>
    Public Sub TranslatesToFrenchFromTheLanguageTheServiceFinds()
        Assert.Equal("Bonjour Monde!", Server.Client().TranslateTo("TEST01", "Hallo Welt!", "fr"))
    End Sub

    <Fact>
    Public Sub TranslatesThroughTheBeginEndPair()
        Dim t As Translator = Server.Client()
        ' Passes no callback or state object; the End call waits for the reply and returns the
        ' translation.
        Dim ar As IAsyncResult = t.BeginTranslateFromTo("TEST01", "good morning", "en", "es", Nothing, Nothing)
        Assert.Equal("bueno mañana", t.EndTranslateFromTo(ar))
    End Sub

    <Fact>
    Public Sub AnUnknownLanguageGivesTheServicesFault()
        ' The service's fault comes back as a SoapException, and its message must name the unknown
        ' code.
        Dim ex As SoapException = Assert.Throws(Of SoapException)(Sub() Server.Client().TranslateTo("TEST01", "Hello", "xx"))
        Assert.Contains("xx", ex.Message)
    End Sub

    <Fact>
    Public Sub NamesLanguagesFromTheStringsTable()
        Assert.Equal("German", New Language("de").Name)
        ' Names come from the language code alone, with no call to the service.
        Assert.Equal("Chinese (Traditional)", New Language("zh-CHT").ToString())
    End Sub

End Class
