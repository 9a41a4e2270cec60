Imports System.Globalization

''' <summary>Imports through DefaultPlugin and CSVImport on the host stand-in's SQLite connection.</summary>
Public Class ImportTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own temporary folder; xUnit builds a new ImportTests for every test, so
    ''' every test starts from a saf.db that SAFConnect has just created from saf.sql because the
    ''' file did not exist yet.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' Field initializers run in declaration order, so _dir is set before this line uses it; placed
    ''' above _dir, this line would hand Path.Combine Nothing and throw.
    ''' </summary>
    Private ReadOnly _connect As New SAFConnect(Path.Combine(_dir, "saf.db"))

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pooled SQLite connections, such as those Rows returns to the pool on disposal, can keep
        ' saf.db open; clearing the pools first lets the recursive delete remove the file.
        SqliteConnection.ClearAllPools()
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' Writes the lines to a file in the test folder and runs one import through a fresh
    ''' DefaultPlugin, as Program.Main does; register:=Nothing leaves SAFType unset so the plug-in
    ''' must ask for the register, and no test reads the value returned from ImportData.
    ''' </summary>
    Private Function Import(fileName As String, lines As String(), callback As TestCallback, Optional register As String = "GRArticle", Optional language As SAFLanguageEnum = SAFLanguageEnum.SAF_Default) As Object
        Dim file = Path.Combine(_dir, fileName)
        ' Lines are joined with LF only and the last line has no line break, so the plug-in reads
        ' files of that shape in every test.
        IO.File.WriteAllText(file, String.Join(vbLf, lines))
        Dim plugin As ISAFPluginNET = New DefaultPlugin
        Dim importer = plugin.CreatePlugin("CSVImport", language)
        ' ParamsValue's setter adds the SAFType node to Properties when it is missing.
        If register IsNot Nothing Then ParamsValue(importer.Properties, "SAFType") = register
        importer.Callback = callback
        Return importer.ImportData(_connect, file)
    End Function

    ''' <summary>
    ''' Reads through a second connection to the same file, so it sees only what the import has
    ''' written to saf.db; each row becomes its columns joined by "|", formatted with the invariant
    ''' culture so 12.5 reads "12.5", and NULL becomes an empty string because Convert.ToString
    ''' gives "" for DBNull.
    ''' </summary>
    Private Function Rows(sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using db As New SqliteConnection("Data Source=" & Path.Combine(_dir, "saf.db")), command As New SqliteCommand(sql, db)
            db.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader.GetValue(i), CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return result
    End Function

    <Fact>
    Public Sub ImportsNewArticlesWithTypedValuesLinksAndDefaults()
        Dim callback As New TestCallback
        ' Only Code, Name, Price, ValidFrom, Active and GRUnit come from the file: "12,5" with a
        ' decimal comma is expected as 12.5, "01.02.2024" as 2024-02-01, Active "1" and "No" as 1
        ' and 0, code KG as IDGRUnit 2 and the empty GRUnit as 1, while ArticleType G and
        ' QuantityType B are expected though the file never names them.
        Import("art.csv", {"Code;Name;Price;ValidFrom;Active;GRUnit", "A1;Widget;12,5;01.02.2024;1;KG", "A2;Gadget;3;15.03.2023;No;"}, callback)
        Assert.Equal({"TXT data imported successfully"}, callback.Messages)
        Assert.Equal({"A1|Widget|12.5|2024-02-01 00:00:00|1|2|G|B", "A2|Gadget|3|2023-03-15 00:00:00|0|1|G|B"},
            Rows("SELECT Code, Name, Price, ValidFrom, Active, IDGRUnit, ArticleType, QuantityType FROM GRArticle ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub UnknownCodesAndBadLinesGoToTheErrFile()
        Dim callback As New TestCallback
        Import("bad.csv", {"Code;Name;GRUnit", "A1;Widget;XX", "A2"}, callback)
        Dim errFile = Path.Combine(_dir, "bad.err.txt")
        Assert.Equal({$"Errors occured, check '{errFile}'"}, callback.Messages)
        ' The error file takes the data file's name with .err.txt in place of .csv, uses CRLF line
        ' ends, and lists each unknown code indented by a tab under its link column.
        Assert.Equal("Incorrect field count on line 3" & vbCrLf & "Missing codes in link [GRUnit]" & vbCrLf & vbTab & "XX" & vbCrLf & vbCrLf, File.ReadAllText(errFile))
        Assert.Equal({"A1|1"}, Rows("SELECT Code, IDGRUnit FROM GRArticle"))
    End Sub

    <Theory>
    <InlineData("No", "Widget|2")>
    <InlineData("Yes", "Bolt|3")>
    Public Sub OverwriteExistingDecidesWhetherFilledValuesStay(answer As String, expected As String)
        ' The same A1 is imported twice with another Name and unit; the "Overwrite existing"
        ' answer decides whether the second file replaces values already filled: "No" keeps Widget
        ' with unit 2 (KG), "Yes" gives Bolt with unit 3 (H).
        Import("a.csv", {"Code;Name;GRUnit", "A1;Widget;KG"}, New TestCallback)
        Dim callback As New TestCallback
        callback.Answers("Overwrite existing") = answer
        Import("b.csv", {"Code;Name;GRUnit", "A1;Bolt;H"}, callback)
        Assert.Equal({"A1|" & expected}, Rows("SELECT Code, Name, IDGRUnit FROM GRArticle"))
    End Sub

    <Fact>
    Public Sub ReadsCommaAndTabFilesAndAsksForAnUnclearDelimiter()
        Dim callback As New TestCallback
        ' A file whose lines all split the same way on a comma or on a tab is imported without a
        ' delimiter question, so Questions must not hold one yet.
        Import("c.csv", {"Code,Name", "B1,Bolt"}, callback)
        Import("t.txt", {"Code" & vbTab & "Name", "B2" & vbTab & "Nut"}, callback)
        Assert.DoesNotContain(callback.Questions, Function(q) q.StartsWith("Field delimiter"))
        callback.Answers("Field delimiter") = ","
        ' Here the data lines split into three and two comma fields, so the delimiter is unclear
        ' and the question offers ",", ";" and Tab; with "," chosen, the three-field line B3 is
        ' expected to be dropped and B4 imported.
        Import("u.csv", {"Code,Name", "B3,Screw,x", "B4,Pin"}, callback)
        Assert.Contains("Field delimiter: ,|;|Tab", callback.Questions)
        Assert.Equal({"B1|Bolt", "B2|Nut", "B4|Pin"}, Rows("SELECT Code, Name FROM GRArticle ORDER BY Code"))
    End Sub

    <Fact>
    Public Sub AsksForTheRegisterWhenNoneIsPreset()
        Dim callback As New TestCallback
        ' The answer must match an option's text exactly; the expected options are the tables that
        ' SAFConnect.TableInfos marks as registers, those with both Code and DXCode columns, in
        ' name order ignoring case, each shown as its name followed by the name in parentheses.
        callback.Answers("Register") = "GRCompany (GRCompany)"
        Import("r.csv", {"Code;Name", "C1;Acme"}, callback, register:=Nothing)
        Assert.Contains("Register: EREmployee (EREmployee)|GRArticle (GRArticle)|GRArticlePriceCat (GRArticlePriceCat)|GRCompany (GRCompany)|GRCompanyCat (GRCompanyCat)|GRCompContPerson (GRCompContPerson)|GRTax (GRTax)|GRUnit (GRUnit)|WRPerson (WRPerson)", callback.Questions)
        Assert.Equal({"C1|Acme"}, Rows("SELECT Code, Name FROM GRCompany"))
    End Sub

    <Fact>
    Public Sub FileWithoutCodeColumnIsRefused()
        Dim callback As New TestCallback
        ' Without a Code column the whole file is refused: the only message is "CODE field is
        ' missing" and GRArticle stays empty.
        Import("n.csv", {"Name;Price", "Widget;1"}, callback)
        Assert.Equal({"CODE field is missing"}, callback.Messages)
        Assert.Empty(Rows("SELECT * FROM GRArticle"))
    End Sub

    <Fact>
    Public Sub MessagesFollowTheLanguageGivenToCreatePlugin()
        Dim callback As New TestCallback
        ' SAFConnect.Attributes always reports SAF_ENG, so the Estonian message shows that the
        ' language passed to CreatePlugin is the one used.
        Import("e.csv", {"Code;Name", "A1;Widget"}, callback, language:=SAFLanguageEnum.SAF_EST)
        Assert.Equal({"TXT andmete import lõppes edukalt"}, callback.Messages)
    End Sub

    <Fact>
    Public Sub ImportsDetailRowsOfEachLine()
        Dim callback As New TestCallback
        ' A header "#Table.Field#n" puts a field of detail row n in another table, so one data
        ' line may carry several detail rows; C2's empty second group is expected to add no row,
        ' and each detail row is linked to its company through IDGRCompany.
        Import("comp.csv", {"Code;Name;#GRCompContPerson.Code#1;#GRCompContPerson.Name#1;#GRCompContPerson.Code#2;#GRCompContPerson.Name#2",
            "C1;Acme;P1;Ann;P2;Bob", "C2;Beta;P3;Cid;;"}, callback, "GRCompany")
        Assert.Equal({"TXT data imported successfully"}, callback.Messages)
        Assert.Equal({"P1|Ann|C1", "P2|Bob|C1", "P3|Cid|C2"}, Rows("SELECT P.Code, P.Name, C.Code FROM GRCompContPerson P JOIN GRCompany C ON C.ID = P.IDGRCompany ORDER BY P.Code"))
    End Sub

    <Fact>
    Public Sub ImportsLinkTableRows()
        Dim callback As New TestCallback
        ' Here the middle part names a register linked from the link table, so
        ' "#GRCompanyCatLink.GRCompanyCat.Code#n" gives a category code expected to be looked up
        ' into IDGRCompanyCat, while Note is stored as written and sys_flags is expected to be 0.
        Import("cat.csv", {"Code;Name;#GRCompanyCatLink.GRCompanyCat.Code#1;#GRCompanyCatLink.Note#1;#GRCompanyCatLink.GRCompanyCat.Code#2;#GRCompanyCatLink.Note#2",
            "C1;Acme;K1;first;K2;second", "C3;Gamma;K1;third;;"}, callback, "GRCompany")
        Assert.Equal({"TXT data imported successfully"}, callback.Messages)
        Assert.Equal({"C1|K1|first|0", "C1|K2|second|0", "C3|K1|third|0"},
            Rows("SELECT C.Code, K.Code, L.Note, L.sys_flags FROM GRCompanyCatLink L JOIN GRCompany C ON C.ID = L.IDGRCompany JOIN GRCompanyCat K ON K.ID = L.IDGRCompanyCat ORDER BY 1, 2"))
    End Sub

    <Fact>
    Public Sub ImportsPersonsWithTheirEmployees()
        Dim callback As New TestCallback
        ' Importing a WRPerson is expected to add an EREmployee row as well, carrying the person's
        ' Name and the Position column, linked through WRPerson.IDEREmployee.
        Import("pers.csv", {"Code;Name;BirthDate;Position", "E1;Eve;01.01.1990;Manager"}, callback, "WRPerson")
        Assert.Equal({"TXT data imported successfully"}, callback.Messages)
        Assert.Equal({"E1|Eve|1990-01-01 00:00:00|Eve|Manager"},
            Rows("SELECT P.Code, P.Name, P.BirthDate, E.Name, E.Position FROM WRPerson P JOIN EREmployee E ON E.ID = P.IDEREmployee"))
    End Sub

    <Fact>
    Public Sub CancelFromTheHostStopsTheImport()
        ' Accept = False makes every InputBox call return False; the import is then expected to
        ' stop without any message.
        Dim refused As New TestCallback With {.Accept = False}
        Import("x.csv", {"Code;Name", "A1;Widget"}, refused)
        Assert.Empty(refused.Messages)
        ' With CancelImport every progress-bar notice returns False, which is expected to end the
        ' import with "Data import canceled"; the last check covers both runs, so neither may have
        ' written a row.
        Dim canceled As New TestCallback With {.CancelImport = True}
        Import("x.csv", {"Code;Name", "A1;Widget"}, canceled)
        Assert.Equal({"Data import canceled"}, canceled.Messages)
        Assert.Empty(Rows("SELECT * FROM GRArticle"))
    End Sub

End Class

''' <summary>The host's callback in a test: answers the questions it is given and records what it is told.</summary>
Public Class TestCallback
    Implements ISAFCallback

    ''' <summary>
    ''' Keyed by question name, such as "Overwrite existing"; a question without an entry takes its
    ''' DefaultValue attribute.
    ''' </summary>
    Public ReadOnly Answers As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each question asked is kept as its name, ": " and its options joined by "|", and the tests
    ''' compare that text whole.
    ''' </summary>
    Public ReadOnly Questions As New List(Of String)
    ''' <summary>
    ''' Holds only MsgBox texts; texts sent through Notify are not kept.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    Public Property Accept As Boolean = True
    Public Property CancelImport As Boolean

    Public Function InputBox(id As Integer, params As ISAFParams, style As SAFMsgBoxStyle) As Boolean Implements ISAFCallback.InputBox
        For Each question In params
            ' Only a node whose Value is an array counts as a question; the answer replaces that
            ' array with the chosen string, and other nodes are left as they are.
            If TypeOf question.Value Is Array Then
                Questions.Add(question.Name & ": " & String.Join("|", CType(question.Value, Array).Cast(Of Object)))
                question.Value = If(Answers.ContainsKey(question.Name), Answers(question.Name), question.Attribute("DefaultValue"))
            End If
        Next
        Return Accept
    End Function

    Public Function Notify(id As Integer, notifyType As enuSAFNotifies, text As String, value As Object) As Boolean Implements ISAFCallback.Notify
        ' Returns False only for SAFNotify_IncProgressBar and only when CancelImport is set;
        ' status and form-load notices always get True.
        Return Not (CancelImport AndAlso notifyType = enuSAFNotifies.SAFNotify_IncProgressBar)
    End Function

    Public Sub MsgBox(id As Integer, text As String) Implements ISAFCallback.MsgBox
        Messages.Add(text)
    End Sub

End Class
