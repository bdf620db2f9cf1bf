Option Strict On
Option Explicit On
Imports PointerLimiter.Probe
Imports Xunit

''' <summary>The rules of the probe's JSON report.</summary>
Public NotInheritable Class ReportTests
    <Fact>
    Public Sub HexFieldsAndNotesFollowTheirFormats()
        Dim report As New ProbeReport()
        ' The detail passed as Nothing is written as an empty string, and the numbers become hex
        ' with the widths checked below.
        report.AddCollection(1, 2, 0, &H46D, &HC53E, Nothing, "p")
        report.AddFeature(3, &H1A00, 0)
        report.AddNote("kept")
        ' Empty and Nothing notes are dropped, so only "kept" remains.
        report.AddNote("")
        report.AddNote(Nothing)
        Dim json = report.ToJson()
        For Each expected In {"""usagePage"": ""0x0001""", """usage"": 2,", """type"": 0,", """vid"": ""0x046D""", """pid"": ""0xC53E""",
                              """detail"": """",", """index"": 3,", """code"": ""0x1A00""", """flags"": ""0x00"""}
            Assert.Contains(expected, json)
        Next
        Assert.Equal({"kept"}, report.Notes)
    End Sub

    <Fact>
    Public Sub PrettyPrinterIndentsAndLeavesStringsAlone()
        Dim report As New ProbeReport() With {.Note = "a: ""b"", {c} [d]"}
        report.AddFeature(1, 1, 0)
        ' ToJson ends its lines with CRLF and indents two spaces per level.
        Dim lines = report.ToJson().Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal("{", lines(0))
        Assert.Equal("  ""app"": ""pointerlimiter"",", lines(1))
        Assert.Contains("  ""note"": ""a: \""b\"", {c} [d]"",", lines)
        Assert.Matches("^  ""createdUtc"": ""\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d\.\d+Z"",$", lines(3))
        Assert.Equal({"  ""features"": [", "    {", "      ""index"": 1,"}, lines.SkipWhile(Function(l) Not l.Contains("features")).Take(3))
        Assert.Equal("}", lines.Last())
    End Sub
End Class
