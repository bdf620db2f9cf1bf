' Collects hardware probe evidence and serialises it to indented JSON, choosing Czech or English
' text for the user. ProbeEvent and ProbeStep hold the captured events and step outcomes.
' ProbeReport gathers collections, features, notes and steps through its Add methods and public
' lists. ToJson then turns everything into plain dictionaries and serialises them, so the report
' must be fully filled in before ToJson is called. The creation time is fixed when the report is
' constructed.
Option Strict On
Option Explicit On
Imports System.Globalization

Namespace Probe
    ''' <summary>
    ''' Bilingual-string helper for the probe. It picks the Czech or the English text from
    ''' the UI culture (a Czech or Slovak UI gets Czech). Kept dependency-free so the probe
    ''' compiles on its own.
    ''' </summary>
    Friend Module Txt
        ' Detected once; the probe never changes language mid-run.
        Private ReadOnly _czech As Boolean = DetectCzech()

        ''' <summary>
        ''' Runs once, from the module's field initialiser. Any exception while reading the culture
        ''' falls back to English.
        ''' </summary>
        Private Function DetectCzech() As Boolean
            Try
                ' Slovak ("sk") maps to Czech as well, so a Slovak UI also gets the Czech string.
                Dim language = CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
                Return String.Equals(language, "cs", StringComparison.OrdinalIgnoreCase) OrElse
                       String.Equals(language, "sk", StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Returns <paramref name="cs"/> for a Czech UI culture, else <paramref name="en"/>.</summary>
        Public Function T(cs As String, en As String) As String
            ' For example, T("Ano", "Yes") returns "Yes" on an English UI.
            Return If(_czech, cs, en)
        End Function
    End Module

    ''' <summary>One captured device event.</summary>
    Friend Class ProbeEvent
        ''' <summary>
        ''' Rounded to one decimal only at export, so 12.37 is written as 12.4.
        ''' </summary>
        Public Property Ms As Double
        Public Property Device As String
        Public Property Kind As String
        ''' <summary>
        ''' Kind and Hex are exported as they are; only Device has null replaced by an empty string.
        ''' </summary>
        Public Property Hex As String
    End Class

    ''' <summary>One guided step's evidence.</summary>
    Friend Class ProbeStep
        Public Property Name As String
        Public Property Skipped As Boolean
        ''' <summary>
        ''' The field is read-only, but the list itself stays mutable; callers append events to it
        ''' directly.
        ''' </summary>
        Public ReadOnly Events As New List(Of ProbeEvent)
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Accumulates the probe evidence and serializes it to JSON for the developer.
    ''' </summary>
    Friend Class ProbeReport
        ''' <summary>
        ''' Read when the report is constructed, not when it is exported.
        ''' </summary>
        Public Property Machine As String = Environment.MachineName
        Public Property Contact As String = String.Empty
        Public Property Note As String = String.Empty
        Public Property Vibrated As String = "n-a"
        ''' <summary>
        ''' Taken once, so the preview, the saved file and the upload carry the same time.
        ''' </summary>
        Private ReadOnly _createdUtc As Date = Date.UtcNow

        ''' <summary>
        ''' These dictionaries are passed straight into the JSON root, so their keys become JSON
        ''' property names.
        ''' </summary>
        Public ReadOnly Collections As New List(Of Dictionary(Of String, Object))
        Public ReadOnly Devices As New List(Of Dictionary(Of String, Object))
        Public ReadOnly Features As New List(Of Dictionary(Of String, Object))
        Public ReadOnly Steps As New List(Of ProbeStep)
        Public ReadOnly Notes As New List(Of String)

        Public Sub AddCollection(usagePage As Integer, usage As Integer, rawType As Integer,
                                 vid As Integer, pid As Integer, detail As String, path As String)
            ' USB identifiers are written as four-digit hex strings, e.g. vid 1133 becomes
            ' "0x046D". Usage and type stay plain numbers.
            Collections.Add(New Dictionary(Of String, Object) From {
                {"usagePage", "0x" & usagePage.ToString("X4", CultureInfo.InvariantCulture)},
                {"usage", usage},
                {"type", rawType},
                {"vid", "0x" & vid.ToString("X4", CultureInfo.InvariantCulture)},
                {"pid", "0x" & pid.ToString("X4", CultureInfo.InvariantCulture)},
                {"detail", If(detail, String.Empty)},
                {"path", If(path, String.Empty)}})
        End Sub

        Public Sub AddFeature(index As Integer, code As Integer, flags As Integer)
            ' The code uses four hex digits and flags use two, e.g. code 26 and flags 5 give
            ' "0x001A" and "0x05".
            Features.Add(New Dictionary(Of String, Object) From {
                {"index", index},
                {"code", "0x" & code.ToString("X4", CultureInfo.InvariantCulture)},
                {"flags", "0x" & flags.ToString("X2", CultureInfo.InvariantCulture)}})
        End Sub

        Public Sub AddNote(text As String)
            ' Null and empty notes are dropped, so the notes array holds only real text.
            If Not String.IsNullOrEmpty(text) Then Notes.Add(text)
        End Sub

        ''' <summary>The probe's version, from the shipped assembly.</summary>
        Public Shared Function ProbeVersion() As String
            Try
                Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            Catch
                Return "0.0.0.0"
            End Try
        End Function

        Private Shared Function OsDescription() As String
            Try
                ' Appends the bitness, giving for example "... x64"; returns "?" if the lookup
                ' throws.
                Return Environment.OSVersion.VersionString & If(Environment.Is64BitOperatingSystem, " x64", " x86")
            Catch
                Return "?"
            End Try
        End Function

        Public Function ToJson() As String
            Dim root As New Dictionary(Of String, Object) From {
                {"app", "pointerlimiter"},
                {"probe", ProbeVersion()},
                {"createdUtc", _createdUtc.ToString("o", CultureInfo.InvariantCulture)},
                {"os", OsDescription()},
                {"machine", If(Machine, String.Empty)},
                {"contact", If(Contact, String.Empty)},
                {"note", If(Note, String.Empty)},
                {"vibrated", Vibrated},
                {"collections", Collections},
                {"devices", Devices},
                {"features", Features},
                {"notes", Notes}}

            ' Steps are rebuilt as dictionaries so that their keys are lower-case and the event
            ' times are rounded.
            Dim stepList As New List(Of Object)
            For Each s In Steps
                Dim evs As New List(Of Object)
                For Each e In s.Events
                    evs.Add(New Dictionary(Of String, Object) From {
                        {"ms", Math.Round(e.Ms, 1)},
                        {"device", If(e.Device, String.Empty)},
                        {"kind", e.Kind},
                        {"hex", e.Hex}})
                Next
                stepList.Add(New Dictionary(Of String, Object) From {
                    {"name", s.Name},
                    {"skipped", s.Skipped},
                    {"events", evs}})
            Next
            root("steps") = stepList

            ' Raising MaxJsonLength prevents the serializer from throwing on long event logs that
            ' exceed its default limit.
            Dim ser As New Web.Script.Serialization.JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
            Return Pretty(ser.Serialize(root))
        End Function

        ' Light pretty-printer (2-space indent) so the exported file is reviewable.
        Private Shared Function Pretty(json As String) As String
            Dim sb As New Text.StringBuilder(json.Length * 2)
            ' inStr is true while inside a string literal; esc records that the previous character
            ' inside it was a backslash.
            Dim indent As Integer = 0, inStr As Boolean = False, esc As Boolean = False
            For Each ch In json
                ' String contents are copied verbatim, so commas, colons and braces in text are
                ' not reformatted. An escaped quote (\") does not end the string.
                If inStr Then
                    sb.Append(ch)
                    If esc Then
                        esc = False
                    ElseIf ch = "\"c Then
                        esc = True
                    ElseIf ch = """"c Then
                        inStr = False
                    End If
                    Continue For
                End If
                Select Case ch
                    Case """"c
                        inStr = True : sb.Append(ch)
                    Case "["c, "{"c
                        ' An opening bracket at indent 0 yields the bracket, a line break and two
                        ' spaces.
                        indent += 1 : sb.Append(ch).Append(vbCrLf).Append(StrDup(indent * 2, " "c))
                    Case "]"c, "}"c
                        ' Math.Max keeps an unbalanced closer from producing a negative width. An
                        ' empty "[]" becomes "[", a blank indented line, then "]".
                        indent -= 1 : sb.Append(vbCrLf).Append(StrDup(Math.Max(0, indent) * 2, " "c)).Append(ch)
                    Case ","c
                        sb.Append(ch).Append(vbCrLf).Append(StrDup(indent * 2, " "c))
                    Case ":"c
                        ' Only structural colons get a trailing space; colons in values such as
                        ' createdUtc sit inside strings and are left alone.
                        sb.Append(": ")
                    Case Else
                        sb.Append(ch)
                End Select
            Next
            Return sb.ToString()
        End Function
    End Class
End Namespace
