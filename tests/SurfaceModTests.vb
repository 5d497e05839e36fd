' One class: Main, readFile and the Rhino stand-in share the console and the working folder.
Public Class SurfaceModTests
    ''' <summary>
    ''' Each test instance gets its own temporary folder and makes it the working folder, so files
    ''' written by one test are not seen by another.
    ''' </summary>
    Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Dim output As New IO.StringWriter()

    Public Sub New()
        IO.Directory.CreateDirectory(dir)
        Environment.CurrentDirectory = dir
        ' With empty standard input, any console read made by Main returns Nothing at once and
        ' does not wait.
        Console.SetIn(New IO.StringReader(""))
        Console.SetOut(output)
    End Sub

    Sub Sample(name As String)
        ' File.Copy throws if the file is already in the working folder, so each sample can be
        ' copied only once per test.
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), name)
    End Sub

    <Fact>
    Public Sub MainModifiesTheSurfaceAndRunsTheScript()
        Sample("surface.txt") : Sample("tst.txt")
        ' An empty genoff.py is enough, because the stub's Command reports a run whenever the
        ' named file exists.
        IO.File.WriteAllText("genoff.py", "")
        Environment.SetEnvironmentVariable("RHINO_DOC", IO.Path.Combine(dir, "surface.txt"))
        SurfaceMod.Main()
        ' Each call builds a new RhinoScript from the unchanged surface.txt, so each run adds one
        ' surface and the regex below counts two.
        SurfaceMod.Main()
        Dim text As String = output.ToString()
        Assert.Contains("Active Document is surface.txt", text)
        Assert.Contains("The Active Surface Name is Hull", text)
        Assert.Contains("Number of points=(6,4)", text)
        Assert.Matches("text dot 18 \S+: 3100,2000,200", text)
        Assert.Equal(2, System.Text.RegularExpressions.Regex.Matches(text, "added surface  .*5600,1000,100 3100,2000,200 3100,3000,0 4500,0,0 .* 4500,3000,0").Count)
        Assert.Matches("\n10.5\r?\n20\r?\n30\r?\n", text)
        Assert.DoesNotContain("Exception", text)
        Assert.Contains("Command ran successfully", text)
    End Sub

    <Fact>
    Public Sub MainWithNoDocumentStillSendsTheScript()
        ' With no document path, the stub's ObjectsByType returns Nothing, which sends Main down
        ' its error path.
        Environment.SetEnvironmentVariable("RHINO_DOC", Nothing)
        SurfaceMod.Main()
        Dim text As String = output.ToString()
        Assert.Contains("Error on obtaining surface points", text)
        ' Searching only the text after the error message checks that the script is still sent
        ' once the error has been shown.
        Assert.Contains("Sending Python Script", text.Substring(text.IndexOf("Error on obtaining")))
        Assert.Contains("Something went wrong", text)
    End Sub

    <Fact>
    Public Sub ReadFileStopsAtADuplicateKey()
        ' Key 5 appears again on the second line, so reading stops there and the line with key 6
        ' is never read.
        IO.File.WriteAllLines("tst.txt", {"5,1,2.5,3", "5,4,5,6", "6,7,8,9"})
        Dim di As Dictionary(Of Integer, Array) = SurfaceMod.readFile()
        Assert.Equal({5}, di.Keys)
        Assert.Equal(New Double() {1, 2.5, 3}, di(5))
    End Sub

    <Fact>
    Public Sub MovePtsMovesEachPointIntoANewDictionary()
        Dim given As New Dictionary(Of Integer, Array) From {{18, New Double() {7000, 0, 0}}, {5, New Double() {1, 2, 3}}}
        ' The first three offsets are added component by component, so 7000-2500=4500, 0+10=10 and
        ' 0+0=0, while 1-2500=-2499, 2+10=12 and 3+0=3.
        Dim moved As Dictionary(Of Integer, Array) = SurfaceMod.movePts(given, New Double() {-2500, 10, 0, 0})
        Assert.Equal(New Double() {4500, 10, 0}, moved(18))
        Assert.Equal(New Double() {-2499, 12, 3}, moved(5))
        Assert.Equal(New Double() {7000, 0, 0}, given(18))
    End Sub
End Class
