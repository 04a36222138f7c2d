Module Program
	' Usage: dotnet run --project example -- PATH [--headers]
	Sub Main(args As String())
		Dim reader As New XmlCsvReader(args(0), args.Contains("--headers"))
		Console.WriteLine("<rows>")
		While reader.Read()
			Console.WriteLine(reader.ReadOuterXml())
		End While
		Console.WriteLine("</rows>")
		reader.Close()
	End Sub
End Module
