''' <summary>
''' Tests XmlCsvReader, which presents a CSV file as a flat XML stream. Each line becomes one
''' element at depth 0, and its fields become attributes named from the header line or from a prefix
''' plus the field index. Each test writes a temporary file through Csv, builds a reader and calls
''' Read before any row data is available. Attribute moves then shift the position within the
''' current row, and Close ends all access.
''' </summary>
Public Class XmlCsvReaderTests

	''' <summary>
	''' Joins the lines with a bare line feed and writes them to a new temporary file, so Csv() with
	''' no arguments gives an empty file.
	''' </summary>
	Private Shared Function Csv(ParamArray lines As String()) As String
		Dim path As String = System.IO.Path.GetTempFileName()
		File.WriteAllText(path, String.Join(vbLf, lines))
		Return path
	End Function

	<Fact>
	Public Sub OpensWithAndWithoutHeaders()
		Dim path As String = Csv("a,b", "1,2")
		' Without headers the first line "a,b" is itself the first row. Before Read the reader is
		' Initial at depth -1, with no name or value.
		Dim plain As New XmlCsvReader(path)
		Assert.False(plain.HasColumnHeaders)
		Assert.Equal(ReadState.Initial, plain.ReadState)
		Assert.Null(plain.Name)
		Assert.Null(plain.Value)
		Assert.Equal(-1, plain.Depth)
		plain.Read()
		Assert.Equal("a,b", plain.Value)

		' With headers the first line is taken as column names, so the first Read lands on "1,2".
		Dim headed As New XmlCsvReader(path, True)
		Assert.True(headed.HasColumnHeaders)
		headed.Read()
		Assert.Equal("1,2", headed.Value)

		' The reader opens the file in its constructor, so a missing path throws before any Read.
		Assert.Throws(Of FileNotFoundException)(Function() New XmlCsvReader(path & ".missing"))
	End Sub

	<Fact>
	Public Sub ReadStepsThroughEveryLineThenEnds()
		' The blank middle line still yields a row, with an empty Value.
		Dim r As New XmlCsvReader(Csv("a,b", "", "c"))
		For Each line As String In {"a,b", "", "c"}
			Assert.True(r.Read())
			Assert.Equal(XmlNodeType.Element, r.NodeType)
			Assert.Equal("row", r.Name)
			Assert.Equal("row", r.LocalName)
			Assert.Equal(0, r.Depth)
			Assert.Equal(ReadState.Interactive, r.ReadState)
			Assert.Equal(line, r.Value)
		Next
		Assert.False(r.Read())
		Assert.True(r.EOF)
		Assert.Equal(ReadState.EndOfFile, r.ReadState)

		' An empty file yields no rows, whether or not headers are expected.
		Assert.False(New XmlCsvReader(Csv()).Read())
		Assert.False(New XmlCsvReader(Csv(), True).Read())
	End Sub

	<Fact>
	Public Sub ColumnsAreNamedByHeaderOrPrefix()
		Dim headed As New XmlCsvReader(Csv("name,age", "Ann,31"), True)
		headed.Read()
		Assert.Equal(2, headed.AttributeCount)
		headed.MoveToAttribute(1)
		Assert.Equal("age", headed.Name)

		Dim plain As New XmlCsvReader(Csv("Ann,31"))
		plain.Read()
		plain.MoveToAttribute(1)
		Assert.Equal("col1", plain.Name)

		' With the duplicate header "a,a" the test expects a single attribute whose value is
		' "1,2".
		Dim repeated As New XmlCsvReader(Csv("a,a", "1,2"), True)
		repeated.Read()
		Assert.Equal(1, repeated.AttributeCount)
		Assert.Equal("1,2", repeated.GetAttribute("a"))

		' The header names only two columns, so the third field falls back to prefix naming by its
		' index: "col2".
		Dim wide As New XmlCsvReader(Csv("a,b", "1,2,3"), True)
		wide.Read()
		Assert.Equal("3", wide.GetAttribute("col2"))
	End Sub

	<Fact>
	Public Sub MovesAmongTheAttributesOfARow()
		Dim r As New XmlCsvReader(Csv("a,b,c"))
		r.Read()
		Assert.True(r.MoveToFirstAttribute())
		Assert.Equal(XmlNodeType.Attribute, r.NodeType)
		Assert.Equal("col0", r.Name)
		Assert.Equal("col0", r.LocalName)
		Assert.Equal("a", r.Value)
		Assert.True(r.MoveToNextAttribute())
		Assert.True(r.MoveToNextAttribute())
		' MoveToNextAttribute fails at the last attribute but leaves the position on col2.
		Assert.False(r.MoveToNextAttribute())
		Assert.Equal("col2", r.Name)
		r.MoveToAttribute(1)
		Assert.Equal("b", r.Value)
		Assert.True(r.MoveToAttribute("col0"))
		Assert.Equal("a", r.Value)
		Assert.False(r.MoveToAttribute("col9"))
		Assert.True(r.MoveToElement())
		Assert.Equal(XmlNodeType.Element, r.NodeType)
		Assert.Equal("row", r.Name)
	End Sub

	<Fact>
	Public Sub UsualLoopSeesEveryRowAndColumn()
		Dim r As New XmlCsvReader(Csv("a,b,c", "1,2,3", "x"))
		Dim seen As New List(Of String)
		' Each Read returns to the row element. MoveToNextAttribute from the element starts at
		' col0, so the row "x" shows that the attribute count varies per row.
		While r.Read()
			seen.Add(r.NodeType.ToString() & " " & r.Name)
			While r.MoveToNextAttribute()
				seen.Add(r.Name & "=" & r.Value)
			End While
		End While
		Assert.Equal({"Element row", "col0=a", "col1=b", "col2=c",
			"Element row", "col0=1", "col1=2", "col2=3",
			"Element row", "col0=x"}, seen)
	End Sub

	<Fact>
	Public Sub ReadsColumnValuesDirectly()
		Dim r As New XmlCsvReader(Csv("name,age", "Ann,31"), True)
		r.Read()
		Assert.Equal("Ann", r.GetAttribute(0))
		Assert.Equal("31", r.GetAttribute("age"))
		Assert.Equal("31", r(1))
		Assert.Equal("Ann", r.Item(0))
		Assert.Equal("Ann", r("name"))
		Assert.Equal("31", r.Item("age"))
		Assert.Null(r.GetAttribute("email"))
		Assert.Null(r("email"))
	End Sub

	<Fact>
	Public Sub ValueFollowsThePosition()
		Dim r As New XmlCsvReader(Csv("Ann,31"))
		r.Read()
		Assert.True(r.HasValue)
		' On the element, ReadString gives the whole line, and ReadInnerXml is empty because a row
		' has no child content.
		Assert.Equal("Ann,31", r.ReadString())
		Assert.Equal("", r.ReadInnerXml())
		r.MoveToAttribute(1)
		Assert.Equal("31", r.ReadString())
	End Sub

	<Fact>
	Public Sub ReadOuterXmlWritesTheRowWithoutMoving()
		Dim r As New XmlCsvReader(Csv("name,age", "Ann,31"), True)
		r.Read()
		r.MoveToAttribute(1)
		' ReadOuterXml serializes the whole row even from an attribute position and does not move
		' the reader.
		Assert.Equal("<row name=""Ann"" age=""31"" />", r.ReadOuterXml())
		Assert.Equal("age", r.Name)

		' A header containing a space and a field containing quotes, an ampersand and angle
		' brackets must still produce parsable XML. The name is encoded as
		' XmlConvert.EncodeLocalName does, and the value is escaped.
		Dim marked As New XmlCsvReader(Csv("first name,note", "Ann,""x"" & <y>"), True)
		marked.Read()
		Dim doc As New XmlDocument()
		doc.LoadXml(marked.ReadOuterXml())
		Assert.Equal("Ann", doc.DocumentElement.GetAttribute(XmlConvert.EncodeLocalName("first name")))
		Assert.Equal("""x"" & <y>", doc.DocumentElement.GetAttribute("note"))
	End Sub

	<Fact>
	Public Sub RowNameAndColumnPrefixCanBeChanged()
		Dim r As New XmlCsvReader(Csv("Ann,31"))
		' Both names are set before Read and apply to the row name and the attribute names.
		r.CsvRowName = "person"
		r.CsvColumnPrefix = "field"
		r.Read()
		Assert.Equal("person", r.Name)
		Assert.Equal("<person field0=""Ann"" field1=""31"" />", r.ReadOuterXml())
	End Sub

	<Fact>
	Public Sub CloseReleasesTheFileAndEndsReading()
		Dim path As String = Csv("Ann,31")
		Dim r As New XmlCsvReader(path)
		r.Read()
		r.Close()
		Assert.Equal(ReadState.Closed, r.ReadState)
		' Opening with FileShare.None succeeds only once Close has released the file handle.
		File.Open(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
		Assert.Null(r.Name)
		Assert.Null(r.Value)
		Assert.Null(r.GetAttribute(0))
		Assert.Null(r.GetAttribute("col0"))
		Assert.Null(r.ReadOuterXml())
		Assert.False(r.MoveToFirstAttribute())
		Assert.False(r.MoveToNextAttribute())
		Assert.False(r.MoveToAttribute("col0"))
		Assert.False(r.MoveToElement())
	End Sub

End Class
