Imports System.IO
Imports System.Text

''' <summary>
''' The file jobs run through the program's start on files each test makes. The program runs
''' unregistered, so convert keeps its 100-row cap; the data here is smaller.
''' </summary>
Public Class FileJobsTests

    ''' <summary>
    ''' Three rows whose second name holds a comma inside quotes; the tests below expect that field
    ''' to come out as one value.
    ''' </summary>
    Private Const Csv As String = "id,name" & vbLf & "1,Alpha" & vbLf & "2,""Be,ta""" & vbLf & "3,Gamma" & vbLf

    ''' <summary>
    ''' CSV, XML and plain-text input give the same rows.
    ''' </summary>
    <Fact>
    Public Sub ConvertCsvXmlAndTextToConsoleText()
        ' The same three rows as CSV, space-aligned text and XML elements. Each is converted with
        ' no output file, so the result goes to the console.
        Dim dir = Folder("a.csv", Csv, "a.txt", "id  name" & vbLf & " 1  Alpha" & vbLf & " 2  Be,ta" & vbLf & " 3  Gamma" & vbLf,
                         "a.xml", "<?xml version=""1.0""?><rows><row><id>1</id><name>Alpha</name></row><row><id>2</id><name>Be,ta</name></row><row><id>3</id><name>Gamma</name></row></rows>")
        For Each f In {"a.csv", "a.txt", "a.xml"}
            Dim r = Gsql.Run(dir, "convert", f)
            Assert.Equal(0, r.ExitCode)
            ' Console text right-aligns the numeric id under its header, which gives " 1", and
            ' leaves the name left-aligned.
            Assert.Equal({"id name", " 1 Alpha", " 2 Be,ta", " 3 Gamma"}, Lines(r.Output))
        Next
        ' The braces in a column name pass through as plain text; they are not read as a {name}
        ' item.
        Dim b = Gsql.Run(Folder("b.csv", "id,a{b}" & vbLf & "1,x" & vbLf), "convert", "b.csv")
        Assert.Equal({"id a{b}", " 1 x"}, Lines(b.Output))
        ' A line that stops before the last columns leaves them empty.
        File.WriteAllText(Path.Combine(dir, "b.txt"), "id  name   city" & vbLf & " 1  Alpha  Rome" & vbLf & " 2  Be" & vbLf)
        ' The second data line stops inside the name column, so its city is empty. TrimEnd drops
        ' the padding the empty column leaves, and "name" is padded to the width of "Alpha".
        Assert.Equal({"id name  city", " 1 Alpha Rome", " 2 Be"}, Lines(Gsql.Run(dir, "convert", "b.txt").Output).Select(Function(l) l.TrimEnd()).ToArray())
    End Sub

    ''' <summary>
    ''' The output file's extension picks the format; the quoted field keeps its separator.
    ''' </summary>
    <Fact>
    Public Sub ConvertWritesEachOutputFormat()
        Dim dir = Folder("a.csv", Csv)
        For Each f In {"o.csv", "o.htm", "o.xml", "o.json", "o.txt"}
            ' The comma separator is passed for every format, but only the CSV output shows it;
            ' the other formats ignore it.
            Assert.Equal(0, Gsql.Run(dir, "convert", "a.csv", f, "/OutputSeparator=,").ExitCode)
        Next
        Dim read = Function(f As String) File.ReadAllText(Path.Combine(dir, f)).Replace(vbCr, "")

        ' String values and the string column's header are quoted, while the numeric id is not.
        ' The comma inside "Be,ta" survives because the field is quoted.
        Assert.Equal("id,""name""" & vbLf & "1,""Alpha""" & vbLf & "2,""Be,ta""" & vbLf & "3,""Gamma""" & vbLf, read("o.csv"))
        Assert.Contains("<tr><th>id</th><th>name</th></tr>" & vbLf & "<tr><td class=""r"">1</td><td>Alpha</td></tr>", read("o.htm"))
        ' The XML output wraps its rows in a table element, one row element per record, with child
        ' elements named after the columns.
        Assert.Contains("<table>" & vbLf & "<row><id>1</id><name>Alpha</name></row>", read("o.xml"))
        ' The JSON output puts one object per line, starts each later line with a comma, and
        ' writes the id as a number.
        Assert.Equal("[{""id"":1,""name"":""Alpha""}" & vbLf & ",{""id"":2,""name"":""Be,ta""}" & vbLf & ",{""id"":3,""name"":""Gamma""}" & vbLf & "]", read("o.json").TrimEnd())
        Assert.StartsWith("id name" & vbLf & " 1 Alpha", read("o.txt"))

        ' Milliseconds in a date-time value are kept. With no /OutputSeparator the CSV output uses
        ' ';', as the expected lines show, and here the header is not quoted.
        File.WriteAllText(Path.Combine(dir, "ms.csv"), "id,t" & vbLf & "1,2024-01-02 10:30:00.123" & vbLf)
        Gsql.Run(dir, "convert", "ms.csv", "ms2.csv")
        Assert.Equal({"id;t", "1;2024-01-02 10:30:00.123"}, Lines(read("ms2.csv")))
        ' A number too large for an integer stays an unquoted JSON number in exponent form.
        File.WriteAllText(Path.Combine(dir, "big.csv"), "id,v" & vbLf & "1,1E+30" & vbLf)
        Gsql.Run(dir, "convert", "big.csv", "big.json")
        Assert.Equal("[{""id"":1,""v"":1E+30}" & vbLf & "]", read("big.json").TrimEnd())
        ' 1234567890000 milliseconds after the Unix epoch is 2009-02-13 23:31:30 UTC. The expected
        ' text is that UTC time, so the +0100 suffix does not shift the value.
        File.WriteAllText(Path.Combine(dir, "d.json"), "[{""d"":""\/Date(1234567890000+0100)\/""}]")
        Gsql.Run(dir, "convert", "d.json", "d.csv")
        Assert.Equal({"d", "2009-02-13 23:31:30"}, Lines(read("d.csv")))
    End Sub

    ''' <summary>
    ''' ToFiles writes one file per row: the column named like the output file names it, the other
    ''' column is its text. A select list picks the two columns of a wider file.
    ''' </summary>
    <Fact>
    Public Sub ConvertToFilesWritesOneFilePerRow()
        Dim dir = Folder("f.csv", "fname,body" & vbLf & "f1,hello" & vbLf & "f2,world" & vbLf, "t.csv", "id,fname,body" & vbLf & "3,f3,three" & vbLf)
        ' The test makes the out folder before the run. The output name out/fname.txt picks the
        ' fname column for file names and keeps the extension.
        Directory.CreateDirectory(Path.Combine(dir, "out"))
        Dim r = Gsql.Run(dir, "convert", "f.csv", "out/fname.txt", "/OutputDataFormat=ToFiles")
        Assert.Equal("", r.Output)
        Assert.Equal("hello", File.ReadAllText(Path.Combine(dir, "out", "f1.txt")))
        Assert.Equal("world", File.ReadAllText(Path.Combine(dir, "out", "f2.txt")))
        ' A query over t.csv selects two of its three columns, which leaves the file-name column
        ' and one text column.
        Gsql.Run(dir, "convert", "SELECT fname, body FROM t.csv", "out/fname.txt", "/OutputDataFormat=ToFiles")
        Assert.Equal("three", File.ReadAllText(Path.Combine(dir, "out", "f3.txt")))
    End Sub

    ''' <summary>
    ''' A query as the first argument: WHERE may name columns the select list drops, ORDER BY an alias.
    ''' </summary>
    <Fact>
    Public Sub SelectQueryOverCsvFile()
        Dim dir = Folder("a.csv", Csv)
        ' WHERE filters on id, which the select list drops. The value prints without quotes in
        ' console text.
        Dim r = Gsql.Run(dir, "SELECT name FROM a.csv WHERE id=2")
        Assert.Equal({"name", "Be,ta"}, Lines(r.Output))
        ' Rows with id 2 and 3 pass the filter, and sorting by the alias n descending puts Gamma
        ' before Be,ta.
        r = Gsql.Run(dir, "SELECT name AS n FROM a.csv WHERE id>1 ORDER BY n DESC", "o.json")
        Assert.Equal("[{""n"":""Gamma""}" & vbLf & ",{""n"":""Be,ta""}" & vbLf & "]", File.ReadAllText(Path.Combine(dir, "o.json")).Replace(vbCr, "").TrimEnd())
        ' A query whose text ends with the letters "http" is still a query, not a web address.
        r = Gsql.Run(dir, "SELECT name AS http FROM a.csv ORDER BY http")
        Assert.Equal({"http", "Alpha", "Be,ta", "Gamma"}, Lines(r.Output))
    End Sub

    <Fact>
    Public Sub ConvertInputAndOutputCodePages()
        Dim dir = Gsql.NewFolder()
        File.WriteAllBytes(Path.Combine(dir, "w.csv"), {&H69, &H64, &H3B, &H6E, &HA, &H31, &H3B, &H43, &H61, &H66, &HE9, &HA}) ' id;n / 1;Café in 1252
        ' Only the input code page is given, so the JSON file is read back as UTF-8 to check the
        ' accented name.
        Gsql.Run(dir, "convert", "w.csv", "u.json", "/InputCodePage=1252")
        ' Both code pages are given, so the text output is checked as raw bytes rather than as
        ' decoded text.
        Gsql.Run(dir, "convert", "w.csv", "w.txt", "/InputCodePage=1252", "/OutputCodePage=1252")

        Assert.Contains("""n"":""Café""", File.ReadAllText(Path.Combine(dir, "u.json"), Encoding.UTF8))
        Dim bytes = File.ReadAllBytes(Path.Combine(dir, "w.txt"))
        Assert.Contains(CByte(&HE9), bytes)
        Assert.DoesNotContain(CByte(&HC3), bytes)

        ' Without /InputCodePage an HTML page's quoted meta charset names its code page.
        File.WriteAllText(Path.Combine(dir, "p.htm"), "<html><head><meta charset=""windows-1252""></head><body><table><tr><th>n</th></tr><tr><td>Café</td></tr></table></body></html>", Encoding.Latin1)
        ' p.htm is written in Latin-1 and no /InputCodePage is passed, so the code page must come
        ' from the quoted meta charset.
        Gsql.Run(dir, "convert", "p.htm", "p.json")
        Assert.Contains("""n"":""Café""", File.ReadAllText(Path.Combine(dir, "p.json"), Encoding.UTF8))
    End Sub

    <Fact>
    Public Sub ConvertInputAndOutputSeparators()
        Dim dir = Folder("p.csv", "id|name" & vbLf & "1|A;B" & vbLf)
        ' Pipe-separated input is written tab-separated. The name value "A;B" is quoted even
        ' though ';' is not the output separator here.
        Gsql.Run(dir, "convert", "p.csv", "t.csv", "/InputSeparator=|", "/OutputSeparator=tab")
        Assert.Equal({"id" & vbTab & """name""", "1" & vbTab & """A;B"""}, Lines(File.ReadAllText(Path.Combine(dir, "t.csv"))))
    End Sub

    ''' <summary>
    ''' A mask makes one task per file, an @list one per line (input, output), and a zip file or a
    ''' folder one per file in it.
    ''' </summary>
    <Fact>
    Public Sub ConvertMaskListZipAndFolder()
        Dim dir = Folder("x1.csv", "id,name" & vbLf & "1,A" & vbLf, "x2.csv", "id,name" & vbLf & "2,B" & vbLf,
                         "list.txt", "x1.csv l1.txt" & vbLf & "x2.csv l2.txt" & vbLf)
        ' The input mask *.csv excludes list.txt. Each output takes its input's base name, so
        ' x2.csv becomes x2.json.
        Gsql.Run(dir, "convert", "*.csv", "*.json")
        Assert.Equal("[{""id"":2,""name"":""B""}", Lines(File.ReadAllText(Path.Combine(dir, "x2.json")))(0))

        ' Each list line names an input and an output. With no output format given, the .txt
        ' extension gives console-style text.
        Assert.Equal(0, Gsql.Run(dir, "convert", "@list.txt").ExitCode)
        Assert.Equal({"id name", " 1 A"}, Lines(File.ReadAllText(Path.Combine(dir, "l1.txt"))))
        Assert.Equal({"id name", " 2 B"}, Lines(File.ReadAllText(Path.Combine(dir, "l2.txt"))))
        ' A leading blank line keeps LF line ends, and a lone CR may end the last line.
        File.WriteAllText(Path.Combine(dir, "list2.txt"), vbLf & "x1.csv m1.txt" & vbLf & "x2.csv m2.txt" & vbLf)
        ' The list starts with an empty line and still yields both tasks.
        Assert.Equal(0, Gsql.Run(dir, "convert", "@list2.txt").ExitCode)
        Assert.Equal({"id name", " 2 B"}, Lines(File.ReadAllText(Path.Combine(dir, "m2.txt"))))
        File.WriteAllText(Path.Combine(dir, "list3.txt"), "x1.csv m3.txt" & vbCr)
        ' The only line ends with a bare CR, and its output name is still read as m3.txt.
        Assert.Equal(0, Gsql.Run(dir, "convert", "@list3.txt").ExitCode)
        Assert.Equal({"id name", " 1 A"}, Lines(File.ReadAllText(Path.Combine(dir, "m3.txt"))))

        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        File.Move(Path.Combine(dir, "x1.csv"), Path.Combine(dir, "sub", "x1.csv"))
        ' After the move, sub holds only x1.csv. Converting the folder runs that one file and
        ' prints it to the console.
        Assert.Equal({"id name", " 1 A"}, Lines(Gsql.Run(dir, "convert", "sub").Output))
        ' The zip is built from the same folder, so its single entry gives the same rows.
        Compression.ZipFile.CreateFromDirectory(Path.Combine(dir, "sub"), Path.Combine(dir, "d.zip"))
        Assert.Equal({"id name", " 1 A"}, Lines(Gsql.Run(dir, "convert", "d.zip").Output))
    End Sub

    ''' <summary>
    ''' Without /Table the table is named after the file; a counting integer column becomes the
    ''' identity key, and the other columns take the narrowest type of their values. With /KeyFields
    ''' only a key column may be an identity. SQLite's script has no comma after the last column.
    ''' </summary>
    <Fact>
    Public Sub MakeCreateFromCsv()
        ' id counts 1, 2, 3, which makes it the identity key. price holds 1.5, 2 and an empty
        ' value, which gives float NULL. d holds dates only, which gives datetime.
        Dim dir = Folder("c.csv", "id,name,price,d" & vbLf & "1,Alpha,1.5,2024-01-02" & vbLf & "2,""Be,ta"",2,2024-02-03" & vbLf & "3,Gamma,,2024-03-04" & vbLf)
        Dim r = Gsql.Run(dir, "make-create", "c.csv")
        Assert.Equal(0, r.ExitCode)
        ' Only the first seven lines are compared, the CREATE TABLE statement itself.
        Assert.Equal({"CREATE TABLE [c] (", "    [id] int IDENTITY(1,1) NOT NULL,", "    [name] nvarchar(255) NULL,",
                      "    [price] float NULL,", "    [d] datetime NULL,", "  CONSTRAINT [PK_c] PRIMARY KEY ([id])", ");"},
                     Lines(r.Output).Take(7).ToArray())
        ' With /KeyFields=name, name becomes a NOT NULL primary key. The option name /table is
        ' given in lower case.
        r = Gsql.Run(dir, "make-create", "c.csv", "/KeyFields=name", "/table=t")
        Assert.Contains("[name] nvarchar(255) NOT NULL,", r.Output)
        Assert.Contains("PRIMARY KEY ([name])", r.Output)
        ' On SQLite with a name key, id is not a key field and so is plain integer rather than an
        ' identity. The last column d has no trailing comma before ");".
        r = Gsql.Run(dir, "make-create", "c.csv", "/ServerType=SQLite", "/KeyFields=name")
        Assert.Contains("    [id] integer NULL," & vbLf & "    [name] varchar(255) PRIMARY KEY NOT NULL,", r.Output.Replace(vbCr, ""))
        Assert.Contains("    [d] datetime NULL" & vbLf & ");", r.Output.Replace(vbCr, ""))
    End Sub

    ''' <summary>
    ''' Each mode reads the same ';'-separated file without /InputSeparator, so every expected
    ''' fragment relies on name being read as the second column.
    ''' </summary>
    <Theory>
    <InlineData("make-fmt", "2   SQLCHAR   0  255  ""\n""         2   ""name""")>
    <InlineData("make-ini", "Col2=name Text")>
    <InlineData("make-bulk", "FORMATFILE = ")>
    <InlineData("make-select", "FROM" & vbLf & "    [s.csv] t")>
    <InlineData("make-ace", "'SELECT * FROM [s.csv]'")>
    Public Sub MakeFormatAndSelectScripts(mode As String, expected As String)
        Dim r = Gsql.Run(Folder("s.csv", "id;name" & vbLf & "1;A" & vbLf), mode, "s.csv")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains(expected, r.Output.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub MakeBulkStartsAtTheFirstDataRow()
        Dim dir = Folder("n.csv", "1;A" & vbLf & "2;B" & vbLf, "p.csv", "Report" & vbLf & "id;name" & vbLf & "1;A" & vbLf)
        ' With no header row, bulk insert starts at row 1.
        Assert.Contains("FIRSTROW = 1)", Gsql.Run(dir, "make-bulk", "n.csv", "/FirstRowHasNames=false").Output)
        Assert.Contains("FIRSTROW = 3)", Gsql.Run(dir, "make-bulk", "p.csv", "/FirstRow=2", "/InputSeparator=;").Output)
    End Sub

    <Fact>
    Public Sub MakeFmtPlusWritesFormatIniCreateAndMsSqlScripts()
        Dim dir = Folder("d.csv", "id,name" & vbLf & "1,A" & vbLf & "2,B" & vbLf)
        ' One run writes seven files, each named from the input's base name d, and /Table sets the
        ' target dbo.d used in the scripts.
        Assert.Equal(0, Gsql.Run(dir, "make-fmt+", "d.csv", "/MsSql", "/Table=dbo.d").ExitCode)

        Dim read = Function(f As String) File.ReadAllText(Path.Combine(dir, f))
        Assert.Contains("""name""", read("d.fmt"))
        Assert.Contains("Col1=id Integer", read("d.ini"))
        Assert.Contains("CREATE TABLE [dbo].[d]", read("d.create.sql"))
        Assert.Contains("FORMATFILE", read("d.select.bulk.sql"))
        Assert.Contains("INSERT INTO dbo.d", read("d.insert.bulk.sql"))
        Assert.Contains("MICROSOFT.ACE.OLEDB", read("d.select.ace.sql"))
        Assert.Contains("INSERT INTO dbo.d", read("d.insert.ace.sql"))
    End Sub

    <Fact>
    Public Sub CleanHtmlWithCutOptions()
        Dim page = "<html>" & vbLf & "<head><script>var x;</script><style>p{}</style></head>" & vbLf &
                   "<body><!-- c --><div id=""m"" class=""k""><p>Hi</p></div></body></html>"
        Dim dir = Folder("p.htm", page)
        ' By default comments are kept and script elements are removed.
        Dim r = Gsql.Run(dir, "clean-html", "p.htm")
        Assert.Contains("<!-- c -->", r.Output)
        Assert.DoesNotContain("<script", r.Output)

        ' /CutComments removes the comment, and /CutAttributes=class removes only that attribute,
        ' leaving id.
        r = Gsql.Run(dir, "clean-html", "p.htm", "/CutComments", "/CutAttributes=class")
        Assert.Contains("<div id=""m"">", r.Output)
        Assert.DoesNotContain("<!--", r.Output)

        ' An unquoted value right before ">" keeps the tag closed.
        r = Gsql.Run(Folder("t.htm", "<html>" & vbLf & "<body><table><tr><td align=left>1</td></tr></table></body></html>"), "clean-html", "t.htm")
        Assert.Contains("<td align=left>1</td>", r.Output)
    End Sub

    <Fact>
    Public Sub ShowHtmlTables()
        Dim page = "<!DOCTYPE html><html><body><p>x</p><table><tr><th>id</th></tr><tr><td>1</td></tr></table>" &
                   "<table><tr><td>z</td></tr></table></body></html>"
        ' Only tables are printed, each under a heading numbered from 0. The paragraph outside the
        ' tables is dropped.
        Dim r = Gsql.Run(Folder("p.htm", page), "show-html-tables", "p.htm")
        Assert.Contains("<h3>Table 0</h3>" & vbLf & "<table>" & vbLf & "<tr><th>id</th></tr>", r.Output.Replace(vbCr, ""))
        Assert.Contains("<h3>Table 1</h3>", r.Output)
        Assert.DoesNotContain("<p>x</p>", r.Output)

        ' Rows whose </tr> is left out stay separate rows.
        r = Gsql.Run(Folder("q.htm", "<!DOCTYPE html><html><body><table><tr><th>id</th><th>name</th><tr><td>1</td><td>A</td><tr><td>2</td><td>B</td></table></body></html>"), "convert", "q.htm")
        Assert.Equal({"id name", " 1 A", " 2 B"}, Lines(r.Output))
    End Sub

    <Fact>
    Public Sub ShowRootsOfJsonAndXml()
        Dim dir = Folder("r.json", "{""data"":{""items"":[{""id"":1}],""total"":1}}",
                         "r.xml", "<root><items><item id=""1""><name>A</name></item></items></root>")
        ' Paths join nested names with dots in document order, and the fields of array items
        ' appear under the array's own path.
        Assert.Equal({"data", "data.items", "data.items.id", "data.total"}, Lines(Gsql.Run(dir, "show-roots", "r.json").Output))
        ' In XML the id attribute and the name child element both appear as paths under item.
        Assert.Equal({"root", "root.items", "root.items.item", "root.items.item.id", "root.items.item.name"},
                     Lines(Gsql.Run(dir, "show-roots", "r.xml").Output))
    End Sub

    <Fact>
    Public Sub FormatFileNotMatchingTheDataIsBadFormatFile()
        Dim dir = Folder("c.csv", "a,b,c" & vbLf & "1,2,3" & vbLf, "s.csv", "a;b" & vbLf & "1;2" & vbLf)
        ' The format file is built from the three-column comma file and then applied to the
        ' two-column ';' file.
        Gsql.Run(dir, "make-fmt", "c.csv", "c.fmt")
        Dim r = Gsql.Run(dir, "make-create", "s.csv", "/FormatFile=c.fmt")
        ' A format file whose field count does not match the data ends the run with exit code 3
        ' and names both counts.
        Assert.Equal(3, r.ExitCode)
        Assert.Contains("Cannot apply the format file 'c.fmt' to s.csv: the data has 2 columns and 3 field names.", r.Output)
    End Sub

    <Fact>
    Public Sub MissingInputIsNotFound()
        ' A missing input file is reported by name as not found.
        Dim r = Gsql.Run(Gsql.NewFolder(), "convert", "none.csv", "o.csv")
        Assert.Equal("Not found: none.csv", r.Output.Trim())
    End Sub

End Class
