Imports System
Imports System.IO
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Text

''' <summary>
''' Provides Xml access to CSV files.
 ''' </summary>
''' <remarks>
''' This class implements the abstract methods of XmlReader in order to
''' project a Xml view of the file passed in. Each Xml element will
''' represent a row from the file. Xml element attributes will represent
''' the columns of that row. Therefore you will probably need to add a
''' wrapper around the elements provided by this class to complete
''' any Xml document created from a CSV file.
 ''' </remarks>
Partial Public Class XmlCsvReader
	Inherits XmlReader
	
	' members
	Private m_fileStream As StreamReader
	''' <summary>
	''' The state moves from Initial to Interactive on the first successful Read. It becomes
	''' EndOfFile when no line remains, or Closed after Close.
	''' </summary>
	Protected m_readState As ReadState
	Protected m_fileName As String
	Protected m_tokenValues As NameValueCollection
	Protected m_headerValues As String()
   Protected m_hasColumnHeaders As Boolean
   Protected m_currentAttributeIndex As Integer
   Protected m_currentLine As String

   ''' <summary>
   ''' This is the element name reported for every row.
   ''' </summary>
   Public CsvRowName As String = "row"
   ''' <summary>
   ''' When there are no headers, columns are named with this prefix plus a zero-based index, for
   ''' example col0, col1, col2.
   ''' </summary>
   Public CsvColumnPrefix As String = "col"

	''' <summary>
	''' Initializes a new instance of the <c>XmlCsvReader</c> class which
	''' exposes Xml interface to <c>filename</c>.
	''' </summary>
	''' <param name="filename">A <c>String</c> indicating the path of the CSV file to read and expose as Xml.</param>
	Public Sub New(filename As String)
		' Without headers, the first line of the file is read as data.
		InitializeClass(filename, False)
   End Sub

	''' <summary>
	''' Initializes a new instance of the <c>XmlCsvReader</c> class which
	''' exposes Xml interface to <c>filename</c>.
	''' </summary>
	''' <param name="filename">A <c>String</c> indicating the path of the CSV file to read and expose as Xml.</param>
	''' <param name="hasColumnHeaders">A <c>Boolean</c> indicating whether the first line of the CSV file contains column header information.</param>
	Public Sub New(filename As String, hasColumnHeaders As Boolean)
		InitializeClass(filename, hasColumnHeaders)
	End Sub

	''' <summary>
	''' Performs object initialization common for all constructors.
	''' </summary>
	''' <param name="filename">A <c>String</c> indicating the path of the CSV file to read and expose as Xml.</param>
	''' <param name="hasColumnHeaders">A <c>Boolean</c> indicating whether the first line of the CSV file contains column header information.</param>
	Private Sub InitializeClass(filename As String, hasColumnHeaders As Boolean)
		
		m_hasColumnHeaders = hasColumnHeaders
		m_fileName = filename
		
		' The file is opened here and stays open until Close is called. A path that cannot be
		' opened makes the constructor throw.
		m_fileStream = New StreamReader(filename)
		m_readState = ReadState.Initial
		m_tokenValues = New NameValueCollection
		' The reader starts out positioned on the element, not on an attribute.
		m_currentAttributeIndex = -1
		m_currentLine = ""
	End Sub

	Public ReadOnly Property HasColumnHeaders() As Boolean
		Get
			Return m_hasColumnHeaders
		End Get
	End Property

	#Region "XmlReader Properties"

	Public Overrides ReadOnly Property Name() As String
		Get
			' Outside Interactive there is no current row, so there is no name to report.
			If m_readState <> ReadState.Interactive Then
				Return Nothing
			End If
			
			Dim toReturn As String = ""

       ' return the row name if we are on the row - otherwise return the column name
       Select Case NodeType
         Case XmlNodeType.Attribute
           ' Attribute names are taken by position from the collection keys, in the order they
           ' were first added.
           toReturn = m_tokenValues.Keys.Item(m_currentAttributeIndex)
         Case XmlNodeType.Element
           toReturn = CsvRowName
       End Select
      
			Return toReturn
		End Get
	End Property

	Public Overrides ReadOnly Property Value() As String
		Get
			' Outside Interactive there is no current row, so there is no value to report.
			If m_readState <> ReadState.Interactive Then
				Return Nothing
			End If
			
			' An attribute gives its column text, the row element the whole line as read.
			If NodeType = XmlNodeType.Attribute Then
				Return GetAttribute(m_currentAttributeIndex)
			End If
			Return m_currentLine
		End Get
	End Property

   Public Overrides ReadOnly Property LocalName() As String
     Get
       ' no need to handle namespaces or prefixes so just return Name
       Return Name
     End Get
   End Property

   Public Overrides ReadOnly Property IsEmptyElement() As Boolean
     Get
       Return False
     End Get
   End Property

   Public Overrides ReadOnly Property NodeType() As XmlNodeType
     Get
       ' An index of -1 means the reader is on the row element. Any other value means it is on
       ' the attribute at that position in m_tokenValues.
       If (m_currentAttributeIndex = -1) Then
         Return XmlNodeType.Element
       Else
         Return XmlNodeType.Attribute
       End If
     End Get
   End Property

	Public Overrides ReadOnly Property ReadState() As ReadState
		Get
			Return m_readState
		End Get
	End Property

   Public Overrides ReadOnly Property IsDefault() As Boolean
     Get
       ' no default attributes for a CSV
       Return False
     End Get
   End Property

   Public Overrides ReadOnly Property AttributeCount() As Integer
     Get
       ' This counts distinct keys, which can be fewer than the fields on the line when header
       ' names repeat.
       Return m_tokenValues.Count
     End Get
   End Property

	Public Overrides ReadOnly Property EOF() As Boolean
		Get
			' EOF becomes True only after a Read has found no further line.
			Return m_readState = ReadState.EndOfFile
		End Get
	End Property

	Public Overrides ReadOnly Property Item(i As Integer) As String
		Get
			Return m_tokenValues.Item(i)
		End Get
	End Property

	Public Overrides ReadOnly Property Item(name As String) As String
		Get
			Return m_tokenValues.Item(name)
		End Get
	End Property

	Public Overrides ReadOnly Property Depth() As Integer
		Get
			' Rows and their attributes all sit at the top level, so every node reports depth
			' 0.
			If m_readState = ReadState.Interactive Then
				Return 0
			End If
			Return -1
		End Get
	End Property

	Public Overrides ReadOnly Property HasValue() As Boolean
		Get
			If m_readState = ReadState.Interactive Then
				Return True
			End If
			Return False
		End Get
	End Property

   Public Overrides ReadOnly Property NamespaceURI() As String
     Get
       ' we have no namespace for CSV so I like to return the filename
       ' which generates a unique namespace for the node
       Return m_fileName
     End Get
   End Property

   Public Overrides ReadOnly Property QuoteChar() As Char
     Get
       ' always returns a double quote since the data specifies no quote char
       Return ControlChars.Quote
     End Get
   End Property

   Public Overrides ReadOnly Property XmlLang() As String
     Get
       ' no language for CSV. Return default empty value.
       Return ""
     End Get
   End Property

   Public Overrides ReadOnly Property XmlSpace() As XmlSpace
     Get
       Return System.Xml.XmlSpace.None
     End Get
   End Property

   Public Overrides ReadOnly Property BaseURI() As String
     Get
       ' all entities come from the same document
       Return m_fileName
     End Get
   End Property

   Public Overrides ReadOnly Property Prefix() As String
     Get
       ' no namespace so no prefix necessary
       Return ""
     End Get
   End Property

   Public Overrides ReadOnly Property Item(name As String, namespaceURI As String) As String
     Get
       ' namespaces are not supported for the flat CSV representation
       Throw New NotImplementedException()
     End Get
   End Property

   Public Overrides ReadOnly Property NameTable() As XmlNameTable
     Get
       ' we don't use a name table since we have no hierarchy
       Throw New NotImplementedException()
     End Get
   End Property

	#End Region

	#Region "XmlReader Methods"

	Public Overrides Function Read() As Boolean
     ' First Read operation. Must read first row of data.
		If m_readState = ReadState.Initial Then
			' read the header line of the CSV if necessary
			If m_hasColumnHeaders = True Then
				' The header line is consumed only on the very first Read, before the first
				' data line. On an empty file it stays unset, and the following ReadLine
				' returns Nothing, ending the read.
				Dim headerLine As String = m_fileStream.ReadLine()
				If Not headerLine Is Nothing Then
					m_headerValues = headerLine.Split(New Char() {","c})
				End If
			End If
		End If
		
		' read next line
		m_currentLine = m_fileStream.ReadLine()
		
     ' ReadLine returns Nothing only at end of stream. A blank line comes back as an empty string
     ' and is still treated as a row.
     If (Not m_currentLine Is Nothing) Then
       ' everything is ok. Set state to Interactive
       m_readState = ReadState.Interactive
     Else
       ' reached the last line in the text file so set state appropriately
       m_readState = ReadState.EndOfFile
       Return False
     End If

     ' un-populate data from previous reading
		m_tokenValues.Clear()
		m_currentAttributeIndex = -1
		
     ' split the line by the comma characters and then loop through collecting
     ' the column values into the collection
		Dim data As String() = m_currentLine.Split(New Char() {","c})
		Dim i As Integer
		
		For i = 0 To data.Length - 1
			Dim colName As String = ""
			If m_hasColumnHeaders = True AndAlso i < m_headerValues.Length Then
				' Column i takes the header entry at position i. A field past the end of the
				' header line is named with the column prefix, as without headers.
				colName = m_headerValues(i)
			Else
         ' use custom column prefix
				colName = CsvColumnPrefix & i.ToString()
			End If
			' NameValueCollection.Add appends to an existing key instead of replacing it. Two
			' header columns with the same name therefore become one attribute whose value is
			' the joined text. For example, header "a,a" with row "1,2" gives a single
			' attribute a = "1,2", and AttributeCount is 1.
			m_tokenValues.Add(colName, data(i))
		Next
		
		' everything went well so return True
		Return True
	End Function

	Public Overrides Sub Close()
		m_fileStream.Close()
		' The state is set after the stream is released. Later calls that check for
		' Interactive then return their empty results.
		m_readState = ReadState.Closed
	End Sub

	Public Overrides Function MoveToFirstAttribute() As Boolean
		' set position to first attribute if possible
		If m_readState <> ReadState.Interactive Then
			Return False
		End If
		
		m_currentAttributeIndex = 0
		Return True
	End Function

	Public Overrides Function MoveToNextAttribute() As Boolean
		' set position to next attribute if possible
		If m_readState <> ReadState.Interactive Then
			Return False
		End If
		
		' This stops at the last attribute. With three columns the index goes 0, 1, 2, then
		' the call returns False and the position stays at 2.
		If m_currentAttributeIndex < m_tokenValues.Count - 1 Then
			m_currentAttributeIndex += 1
		Else
			Return False
		End If
		
		Return True
	End Function

	Public Overrides Function GetAttribute(i As Integer) As String
		If m_readState <> ReadState.Interactive Then
			Return Nothing
		End If
		Return m_tokenValues.Item(i)
	End Function

	Public Overrides Function GetAttribute(name As String) As String
		If m_readState <> ReadState.Interactive Then
			Return Nothing
		End If
		Return m_tokenValues.Item(name)
	End Function

	Public Overrides Sub MoveToAttribute(i As Integer)
		If m_readState <> ReadState.Interactive Then
			Exit Sub
		End If
     m_currentAttributeIndex = i
	End Sub

	Public Overrides Function MoveToAttribute(name As String) As Boolean

     If m_readState <> ReadState.Interactive Then
       Return False
     End If

     ' get the index of the attribute with the specified name if it exists
     For i As Integer = 0 To AttributeCount - 1
       If m_tokenValues.Keys.Item(i) = name Then
         m_currentAttributeIndex = i
         Return True
       End If
     Next

     Return False
	End Function

	Public Overrides Function MoveToElement() As Boolean
     If m_readState <> ReadState.Interactive Then
       Return False
     End If

     m_currentAttributeIndex = -1
     Return True
	End Function

	Public Overrides Function ReadInnerXml() As String
     ' no concept of inner Xml, return default.
     If m_readState <> ReadState.Interactive Then
       Return Nothing
     End If

     Return ""
	End Function

	Public Overrides Function ReadOuterXml() As String
     If m_readState <> ReadState.Interactive Then
       Return Nothing
     End If

     Dim toReturn As New StringBuilder("")
     Dim attrName As String

     toReturn.Append("<")
     toReturn.Append(CsvRowName)
     toReturn.Append(" ")

     ' Enumerating a NameValueCollection yields its keys, so attrName is a column name and the
     ' value is looked up by that key.
     For Each attrName In m_tokenValues
       toReturn.Append(XmlConvert.EncodeLocalName(attrName))
       toReturn.Append("=")
       toReturn.Append(Me.QuoteChar)
       toReturn.Append(System.Security.SecurityElement.Escape(m_tokenValues.Item(attrName)))
       toReturn.Append(Me.QuoteChar)
       toReturn.Append(" ")
     Next

     toReturn.Append("/>")

     Return toReturn.ToString

	End Function

	Public Overrides Function ReadString() As String
     If m_readState <> ReadState.Interactive Then
       Return Nothing
     End If

     Return Value
	End Function
	
	''' <summary>
	''' Always throws <c>System.NotImplementedException</c>.  Do not implement namespace based methods as namespaces suck.
	''' </summary>
	Public Overrides Function GetAttribute(name As String, namespaceURI As String) As String
		' didn't implement this for namespace querying since our 
		' CSV representation is a flat document
		Throw New NotImplementedException()
	End Function

	''' <summary>
	''' Always throws <c>System.NotImplementedException</c>.  Do not implement namespace based methods as namespaces suck.
	''' </summary>
	Public Overrides Function LookupNamespace(prefix As String) As String
		' didn't implement this for namespace querying since our 
		' CSV representation is a flat document
		Throw New NotImplementedException()
	End Function

	''' <summary>
	''' Always throws <c>System.NotImplementedException</c>.  Do not implement namespace based methods as namespaces suck.
	''' </summary>
	Public Overrides Function MoveToAttribute(name As String, ns As String) As Boolean
		' didn't implement this for namespace querying since our 
		' CSV representation is a flat document
		Throw New NotImplementedException()
	End Function

   Public Overrides Function ReadAttributeValue() As Boolean
     Throw New NotImplementedException()
   End Function

	''' <summary>
   ''' Always throws <c>System.NotImplementedException</c> since this method is specific
   ''' to XmlNodeReader (in the .NET Framework).
   ''' </summary>
	Public Overrides Sub ResolveEntity()
		' didn't implement this since it specifically applies to 
		' XmlNodeReader and has nothing to do with this class
		Throw New NotImplementedException()
	End Sub

	#End Region 
End Class
